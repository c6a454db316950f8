Imports System.Data
Imports System.Data.SqlClient
Imports WelmeviaLibrary


Imports WelmeviaLibrary.WelmeviaValidation.Validating
Imports WelmeviaLibrary.WelmeviaSQL
Imports WelmeviaLibrary.Common.Common



Namespace BI_DbLayer
''' <summary>
''' Maintains the PrilaLia_Report table: it creates the table, adds later columns and defaults,
''' inserts, updates and deletes rows, and reads them back by id, by filter or by name. Insert_,
''' Update_ and Delete_ run on the Connection and Transaction the caller supplies. Schema setup and
''' every read open and close their own connection from PublicVariables.CnString. Each method
''' catches errors, writes the message to LastErrorDesc_ and returns a fallback (False, an empty
''' DataTable, -1 or "") instead of throwing. CreateTableIfNotExist must run before
''' AddColumnsIfNotExist, and both before Insert_, because Insert_ never supplies IsActive and
''' relies on the default that AddColumnsIfNotExist adds.
''' </summary>
Public Class PrilaLia_Report

    ''' <summary>
    ''' Concatenated directly into every SQL text and into the constraint names, so the primary key
    ''' becomes PK_PrilaLia_Report.
    ''' </summary>
    Public Const TableName_ As String = "PrilaLia_Report"

    Public Const RowID As String = "RowID"
    Public Const RowName As String = "RowName"

    Public Const UniqueName As String = "UniqueName"

    ''' <summary>
    ''' GridOrChartView and SplitContainer1_Panel1Collapsed are not in CREATE TABLE; only
    ''' AddColumnsIfNotExist adds them, as nullable columns.
    ''' </summary>
    Public Const GridOrChartView As String = "GridOrChartView"

    Public Const SplitContainer1_Panel1Collapsed As String = "SplitContainer1_Panel1Collapsed"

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
    ''' Only Insert_, Update_ and Delete_ use these two fields; no method here opens, commits or
    ''' closes them, so the caller decides when the work is committed.
    ''' </summary>
    Private Transaction_ As SqlTransaction
    Private Connection_ As SqlConnection

    Public Property Transaction() As SqlTransaction
        Get
            Return Transaction_
        End Get
        Set(ByVal value As SqlTransaction)
            Transaction_ = value
        End Set
    End Property

    Public Property Connection() As SqlConnection
        Get
            Return Connection_
        End Get
        Set(ByVal value As SqlConnection)
            Connection_ = value
        End Set
    End Property


    ''' <summary>
    ''' Use this constructor before calling the write methods, passing an open connection and the
    ''' transaction begun on it.
    ''' </summary>
    Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub
    ''' <summary>
    ''' Leaves Connection_ and Transaction_ as Nothing, which is enough for schema setup and the
    ''' read methods because they create their own connections; a write on such an instance fails
    ''' inside its Try and returns False.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Builds one batch that creates the table only when the IF finds no user table with this name,
    ''' so calling it on every start is harmless once the table exists.
    ''' </summary>
    Public Sub CreateTableIfNotExist()

        Dim Connection As SqlConnection = New SqlConnection(PublicVariables.CnString)
        Dim Command As New SqlCommand
        Try

            Dim Sql As String = ""

            ' OBJECT_ID with type 'U' matches only a user table, and the count of 0 is what lets
            ' CREATE TABLE run.
            Sql &= "IF (SELECT COUNT(*) FROM SYSOBJECTS WHERE id=OBJECT_ID('" & TableName_ & "','U')) = 0" & ControlChars.NewLine
            Sql &= "BEGIN" & ControlChars.NewLine
            Sql &= "CREATE TABLE " & TableName_ & ControlChars.NewLine
            Sql &= "(" & ControlChars.NewLine

            ' An identity with no seed starts at 1 and steps by 1, so real rows never get 0 or a
            ' negative RowID, which the lookups below rely on.
            Sql &= RowID & " bigint identity not null" & ControlChars.NewLine
            Sql &= "," & RowName & " nvarchar(100) not null " & ControlChars.NewLine
            Sql &= "," & UniqueName & " nvarchar(200) not null  " & ControlChars.NewLine

            ' NOT NULL with no default at creation; Insert_ only succeeds after
            ' AddColumnsIfNotExist has attached a default of 1.
            Sql &= "," & IsActive & " bit not null " & ControlChars.NewLine
            Sql &= "," & RowDesc & " nvarchar(500) null " & ControlChars.NewLine
            Sql &= "," & InsertedBy & " smallint null " & ControlChars.NewLine
            Sql &= "," & UpdatedBy & " smallint null " & ControlChars.NewLine

            ' The date and time text from FarsiDate.strFarsiDate and Common.MyFormatTime must fit
            ' in 10 and 5 characters.
            Sql &= "," & FDateInsert & " char(10) null " & ControlChars.NewLine
            Sql &= "," & FDateUpdate & " char(10) null " & ControlChars.NewLine
            Sql &= "," & FTimeInsert & " char(5) null " & ControlChars.NewLine
            Sql &= "," & FTimeUpdate & " char(5) null " & ControlChars.NewLine
            Sql &= "," & InsertServerDateTime & " datetime null " & ControlChars.NewLine
            Sql &= "," & UpdateServerDateTime & " datetime null " & ControlChars.NewLine

            ' smallint, so the counter that Update_ raises by one on each save tops out at 32767.
            Sql &= "," & RowUpdateVersion & " smallint null" & ControlChars.Tab & ControlChars.NewLine
            Sql &= "," & UniqueIdentifierValue & " uniqueidentifier null " & ControlChars.NewLine

            Sql &= ",constraint PK_" & TableName_ & " primary key clustered (" & RowID & ")" & ControlChars.NewLine

            ' The uniqueness covers the pair, so the same RowName may appear once under each
            ' different UniqueName, and a duplicate pair makes Insert_ return False.
            Sql &= ",constraint UQ_" & TableName_ & "_" & RowName & " unique nonclustered (" & RowName & "," & UniqueName & ")" & ControlChars.NewLine

            Sql &= ")" & ControlChars.NewLine
            Sql &= "END" & ControlChars.NewLine
            Sql &= "" & ControlChars.NewLine


            Connection.Open()


            With Command
                .Connection = Connection
                .CommandType = CommandType.Text
                ' Measured in seconds, as for every CommandTimeout in this class.
                .CommandTimeout = 2000
                .CommandText = Sql
            End With
            Command.ExecuteNonQuery()

        Catch ex1 As SqlException

            ' SqlException goes through Msg.GetFarsiException; any other error keeps
            ' Err.Description.
            LastErrorDesc_ = Msg.GetFarsiException(ex1)

        Catch ex As Exception
            LastErrorDesc_ = Err.Description
        Finally
            Command.Dispose()
            If Connection.State = ConnectionState.Open Then
                Connection.Close()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Adds the two later columns and three default constraints inside one transaction of its own,
    ''' which only becomes durable through the Commit at the end.
    ''' </summary>
    Public Sub AddColumnsIfNotExist()

        Dim Connection As SqlConnection = New SqlConnection(PublicVariables.CnString)
        Dim Command As New SqlCommand
        Try

            Connection.Open()

            ' GeneralOperations gets this transaction and connection, so all five changes run in
            ' it; if any throws, Commit is skipped and closing the connection in Finally ends the
            ' transaction uncommitted.
            Dim trn As SqlTransaction = Connection.BeginTransaction
            Dim ObjDbStructure As SharedSQL.GeneralOperations
            ObjDbStructure = New SharedSQL.GeneralOperations(trn, Connection)

            ObjDbStructure.ALTER_TABLE_ADD_Column(TableName_, GridOrChartView, "nvarchar(10) null")
            ObjDbStructure.ALTER_TABLE_ADD_Column(TableName_, SplitContainer1_Panel1Collapsed, "bit null")


            ' These defaults fill IsActive with 1, InsertServerDateTime with the server time and
            ' RowUpdateVersion with 1 whenever Insert_ omits them, which it does for all three.
            ObjDbStructure.ALTER_TABLE_ADD_Default_Constraint(TableName_, IsActive, "DF_PrilaLia_Report_IsActive", "1")


            ObjDbStructure.ALTER_TABLE_ADD_Default_Constraint(TableName_, InsertServerDateTime, "DF_PrilaLia_Report_InsertServerDateTime", "getdate()")

            ObjDbStructure.ALTER_TABLE_ADD_Default_Constraint(TableName_, RowUpdateVersion, "DF_PrilaLia_Report_RowUpdateVersion", "1")


            trn.Commit()

        Catch ex1 As SqlException

            LastErrorDesc_ = Msg.GetFarsiException(ex1)

        Catch ex As Exception
            LastErrorDesc_ = Err.Description
        Finally
            Command.Dispose()
            If Connection.State = ConnectionState.Open Then
                Connection.Close()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Inserts one row on the caller's transaction and returns True only when ExecuteNonQuery
    ''' completes without an exception.
    ''' </summary>
    Public Function Insert_(ByVal UniqueName_ As String, _
                           ByVal RowName_ As String, _
                           ByVal GridOrChartView_ As String, _
                           ByVal SplitContainer1_Panel1Collapsed_ As Boolean, _
                           ByVal RowDesc_ As String, _
                           ByVal UniqueIdentifierValue_ As String) As Boolean

        Dim Result As Boolean = False
        Dim Command As New SqlCommand
        Try

            ' The current user's RowID goes through CInt, and the InsertedBy column holds it as
            ' smallint.
            Dim InsertedBy_ As Integer = CInt(PublicVariables.CurrentUserInfo_.RowID)
            Dim FDateInsert_ As String = FarsiDate.strFarsiDate
            Dim FTimeInsert_ As String = Common.MyFormatTime


            ' FieldsList and ValuesList are parallel: entry i names the column for value i, nine
            ' of each, so adding a column means adding to both at the same position.
            Dim FieldsList() As Object = { _
                                           UniqueName, RowName, GridOrChartView, SplitContainer1_Panel1Collapsed, RowDesc, _
                                           InsertedBy, FDateInsert, FTimeInsert, _
                                           UniqueIdentifierValue}

            Dim ValuesList() As Object = {UniqueName_, RowName_, GridOrChartView_, SplitContainer1_Panel1Collapsed_, RowDesc_, _
                                           InsertedBy_, FDateInsert_, FTimeInsert_, _
                                           UniqueIdentifierValue_}

            ' The builder returns a fresh command, so the connection, transaction and timeout have
            ' to be set on it afterwards.
            Command = WelmeviaSQL.SQL_Builder.Build_Insert_Command(TableName_, FieldsList, ValuesList)

            With Command
                .CommandTimeout = 300
                .Connection = Connection_
                .Transaction = Transaction_
            End With
            Command.ExecuteNonQuery()

            Result = True

        Catch ex1 As SqlException

            LastErrorDesc_ = Msg.GetFarsiException(ex1)

        Catch ex As Exception
            LastErrorDesc_ = Err.Description
        Finally
            Command.Dispose()

        End Try

        Return Result

    End Function

    ''' <summary>
    ''' Updates the row with RowID_ and stamps the updater, the local date and time, the server time
    ''' and a bumped version. It returns True even when no row matches, because it only checks that
    ''' no exception was raised.
    ''' </summary>
    Public Function Update_(ByVal RowID_ As Long, _
                      ByVal RowName_ As String, _
                           ByVal GridOrChartView_ As String, _
                           ByVal SplitContainer1_Panel1Collapsed_ As Boolean, _
                       ByVal RowDesc_ As String, _
                       ByVal IsActive_ As Boolean) As Boolean

        Dim Result As Boolean = False
        Dim Command As New SqlCommand
        Try

            Dim UpdatedBy_ As Integer = CInt(PublicVariables.CurrentUserInfo_.RowID)
            Dim FDateUpdate_ As String = FarsiDate.strFarsiDate
            Dim FTimeUpdate_ As String = Common.MyFormatTime

            ' Both values are strings holding SQL expression text after the "<<Sql_Keyword>>"
            ' prefix, not plain data, so the update depends on SQL_Builder reading that prefix.
            Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
            ' With the constant expanded this reads "(RowUpdateVersion + 1)", so a row at version
            ' 3 is saved as 4 within the same statement.
            Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (" & RowUpdateVersion & " + 1) "


            Dim FieldsList() As Object = { _
                                           RowName, GridOrChartView, SplitContainer1_Panel1Collapsed, RowDesc, IsActive, _
                                           UpdatedBy, FDateUpdate, FTimeUpdate, _
                                           UpdateServerDateTime, RowUpdateVersion}

            Dim ValuesList() As Object = {RowName_, GridOrChartView_, SplitContainer1_Panel1Collapsed_, RowDesc_, IsActive_, _
                                           UpdatedBy_, FDateUpdate_, FTimeUpdate_, _
                                           UpdateServerDateTime_, RowUpdateVersion_}


            ' The WHERE text refers to @RowID, a value the builder is not given, which is why the
            ' parameter is added to the command below.
            Command = WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, FieldsList, ValuesList, "(" & RowID & " = @" & RowID & ")")

            With Command
                .CommandTimeout = 300
                .Connection = Connection_
                .Transaction = Transaction_
                .Parameters.AddWithValue("@" & RowID, RowID_)
            End With
            Command.ExecuteNonQuery()

            Result = True

        Catch ex1 As SqlException

            LastErrorDesc_ = Msg.GetFarsiException(ex1)

        Catch ex As Exception
            LastErrorDesc_ = Err.Description
        Finally
            Command.Dispose()

        End Try

        Return Result

    End Function

    ''' <summary>
    ''' Deletes by RowID on the caller's transaction; as with Update_, a missing row still yields
    ''' True.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Long) As Boolean

        Dim Result As Boolean = False
        Dim Command As New SqlCommand
        Try


            Dim FieldsList() As Object = {RowID}

            Dim ValuesList() As Object = {RowID_}


            ' The single field and value pair becomes the delete condition on RowID.
            Command = WelmeviaSQL.SQL_Builder.Build_Delete_Command(TableName_, FieldsList, ValuesList)

            With Command
                .CommandTimeout = 300
                .Connection = Connection_
                .Transaction = Transaction_
                .ExecuteNonQuery()
            End With

            Result = True

        Catch ex1 As SqlException

            LastErrorDesc_ = Msg.GetFarsiException(ex1)

        Catch ex As Exception
            LastErrorDesc_ = Err.Description
        Finally
            Command.Dispose()

        End Try

        Return Result

    End Function

    ''' <summary>
    ''' Reads one row on its own connection. A missing id gives a table with the columns and zero
    ''' rows, while a failure gives the empty DataTable created at the start.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable

        Dim ds As New DataSet
        Dim Result As New DataTable
        Dim da As New SqlDataAdapter
        Dim Connection As SqlConnection = New SqlConnection(PublicVariables.CnString)
        Dim Command As New SqlCommand
        Try

            Connection.Open()


            ' Unlike the other methods, this condition spells out the literal "RowID" rather than
            ' using the constant.
            Command = WelmeviaSQL.SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")

            With Command
                .CommandTimeout = 2000
                .Connection = Connection
                .Parameters.AddWithValue("@RowID", RowID_)
            End With

            da.SelectCommand = Command
            da.Fill(ds)
            Result = ds.Tables(0)
        Catch ex1 As SqlException

            LastErrorDesc_ = Msg.GetFarsiException(ex1)

        Catch ex As Exception
            LastErrorDesc_ = Err.Description
        Finally
            Command.Dispose()
            ds.Dispose()
            da.Dispose()

            If Connection.State = ConnectionState.Open Then
                Connection.Close()
            End If

        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Returns the rows for one UniqueName, optionally narrowed by a RowName substring, by active
    ''' state and by extra caller SQL, all on its own connection.
    ''' </summary>
    Public Function Select_All(ByVal IsActive_ As Enums.IsActive, _
                               ByVal UniqueName_ As String, _
                               ByVal RowName_ As String, _
                               ByVal Where_ As String) As DataTable

        Dim ds As New DataSet
        Dim Result As New DataTable
        Dim da As New SqlDataAdapter
        Dim Connection As SqlConnection = New SqlConnection(PublicVariables.CnString)
        Dim Command As New SqlCommand
        Try


            Dim Str_IsActive_ As String = ""

            ' ShowAll, or any value not listed, adds no condition; the other two compare IsActive
            ' with 1 or 0.
            Select Case IsActive_
                Case Enums.IsActive.ShowAll
                    Str_IsActive_ = ""
                Case Enums.IsActive.ShowActive
                    Str_IsActive_ = "and (A." & IsActive & "=1)"
                Case Enums.IsActive.ShowInActive
                    Str_IsActive_ = "and (A." & IsActive & "=0)"
            End Select


            Dim Sql As String = ""

            Sql &= "SELECT A.*" & ControlChars.NewLine
            Sql &= "FROM " & TableName_ & " A" & ControlChars.NewLine
            Sql &= "WHERE (1=1)" & ControlChars.NewLine

            ' Always filtered by exact UniqueName, so rows from other UniqueName groups never
            ' appear.
            Sql &= "AND (A." & UniqueName & " = @" & UniqueName & ")" & ControlChars.NewLine
            ' If(RowName_, "") treats Nothing as empty, so a missing or all-blank RowName_ leaves
            ' out the name filter completely.
            If If(RowName_, "").Trim.Length > 0 Then
                ' Example: RowName_ "ab" matches any RowName containing "ab", such as "xaby",
                ' because the parameter is wrapped in % on both sides.
                Sql &= "AND (A." & RowName & " LIKE N'%' + @" & RowName & " + '%' )" & ControlChars.NewLine
            End If
            Sql &= Str_IsActive_ & ControlChars.NewLine

            Dim Sql2 As String
            Sql2 = ""

            ' READ UNCOMMITTED takes no shared locks, so the read returns rows written in
            ' transactions that are still open, even uncommitted ones, and does not wait for them.
            Sql2 &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & ControlChars.NewLine

            Sql2 &= "SELECT * FROM " & ControlChars.NewLine
            ' Wrapping the inner query as derived table Q lets Where_ refer to any column of the
            ' table without the A alias.
            Sql2 &= "(" & Sql & ")Q" & ControlChars.NewLine
            Sql2 &= "WHERE (1=1) " & ControlChars.NewLine

            ' Where_ is appended after "WHERE (1=1)", so it must start with AND or be empty, for
            ' example "AND (RowID > 10)".
            Sql2 &= Where_ & ControlChars.NewLine


            Sql2 &= "" & ControlChars.NewLine

            Connection.Open()

            With Command
                .Connection = Connection
                .CommandType = CommandType.Text
                .CommandTimeout = 2000
                .CommandText = Sql2

                .Parameters.AddWithValue("@" & UniqueName, UniqueName_)
                ' Added even when the LIKE line was left out; an unused parameter does not stop
                ' the query.
                .Parameters.AddWithValue("@" & RowName, If(RowName_, ""))

            End With
            da.SelectCommand = Command
            da.Fill(ds)
            Result = ds.Tables(0)
        Catch ex1 As SqlException

            LastErrorDesc_ = Msg.GetFarsiException(ex1)

        Catch ex As Exception
            LastErrorDesc_ = Err.Description
        Finally
            Command.Dispose()
            da.Dispose()
            ds.Dispose()

            If Connection.State = ConnectionState.Open Then
                Connection.Close()
            End If

        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Returns True when no other row in the same UniqueName group has RowName_ or one of its six
    ''' variants. It also returns False on any error, so a failed check reads as "not unique".
    ''' </summary>
    Public Function IsUnique_RowName(ByVal RowName_ As String, ByVal UniqueName_ As String, ByVal RowID_ As Long) As Boolean

        Dim Result As Boolean = False

        Dim Connection As SqlConnection = New SqlConnection(PublicVariables.CnString)
        Dim Command As New SqlCommand
        Try

            Dim Count_ As Long = 0

            Dim Sql As String = ""

            ' Reads without shared locks, so on this separate connection it still counts rows that
            ' the caller's own open transaction has written and does not block on them.
            Sql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & ControlChars.NewLine


            Sql &= "SELECT COUNT(*) " & ControlChars.NewLine
            Sql &= "FROM " & TableName_ & " A" & ControlChars.NewLine
            ' Excluding RowID_ lets an edited row keep its own name: for row 5 named "A", checking
            ' "A" with RowID_ 5 counts 0 and gives True. For a new row, pass 0, which no identity
            ' value ever takes.
            Sql &= "WHERE (A." & RowID & " <> @" & RowID & ")" & ControlChars.NewLine

            Sql &= "AND (A." & UniqueName & " = @" & UniqueName & ")" & ControlChars.NewLine

            ' Seven comparisons: the raw name plus the values from GetFarsi, GetFarsi2, GetFarsi3,
            ' GetArabic, GetArabic2 and GetArabic3 for the same input, so a match on any one
            ' counts.
            Sql &= "AND ((A." & RowName & " = @" & RowName & ")" & ControlChars.NewLine
            Sql &= "OR (A." & RowName & " = @" & RowName & "_Farsi)" & ControlChars.NewLine
            Sql &= "OR (A." & RowName & " = @" & RowName & "_Farsi2)" & ControlChars.NewLine
            Sql &= "OR (A." & RowName & " = @" & RowName & "_Farsi3)" & ControlChars.NewLine
            Sql &= "OR (A." & RowName & " = @" & RowName & "_Arabic)" & ControlChars.NewLine
            Sql &= "OR (A." & RowName & " = @" & RowName & "_Arabic2)" & ControlChars.NewLine
            Sql &= "OR (A." & RowName & " = @" & RowName & "_Arabic3))" & ControlChars.NewLine

            Sql &= "" & ControlChars.NewLine

            Connection.Open()

            With Command
                .Connection = Connection
                .CommandType = CommandType.Text
                .CommandTimeout = 2000
                .CommandText = Sql

                .Parameters.AddWithValue("@" & RowName, RowName_)
                .Parameters.AddWithValue("@" & RowName & "_Farsi", GetFarsi(RowName_))
                .Parameters.AddWithValue("@" & RowName & "_Farsi2", GetFarsi2(RowName_))
                .Parameters.AddWithValue("@" & RowName & "_Farsi3", GetFarsi3(RowName_))
                .Parameters.AddWithValue("@" & RowName & "_Arabic", GetArabic(RowName_))
                .Parameters.AddWithValue("@" & RowName & "_Arabic2", GetArabic2(RowName_))
                .Parameters.AddWithValue("@" & RowName & "_Arabic3", GetArabic3(RowName_))

                .Parameters.AddWithValue("@" & UniqueName, UniqueName_)
                .Parameters.AddWithValue("@" & RowID, RowID_)


            End With

            Count_ = 0
            ' The fallback 0D is passed to GetNumericValue, and only a count of exactly 0 makes
            ' the result True.
            Count_ = Convert.ToInt64(GetNumericValue(Command.ExecuteScalar, 0D))

            If Count_ = 0 Then
                Result = True
            Else
                Result = False
            End If

        Catch ex1 As SqlException

            LastErrorDesc_ = Msg.GetFarsiException(ex1)

        Catch ex As Exception
            LastErrorDesc_ = Err.Description
        Finally
            Command.Dispose()

            If Connection.State = ConnectionState.Open Then
                Connection.Close()
            End If

        End Try

        Return Result

    End Function

    ''' <summary>
    ''' Looks up a row id by name and UniqueName using the same seven-way name match as
    ''' IsUnique_RowName, returning -1 on failure.
    ''' </summary>
    Public Function Get_RowID(ByVal RowName_ As String, ByVal UniqueName_ As String) As Long

        Dim Result As Long = -1

        Dim Connection As SqlConnection = New SqlConnection(PublicVariables.CnString)
        Dim Command As New SqlCommand
        Try


            Dim Sql As String = ""

            Sql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & ControlChars.NewLine

            ' TOP 1 with no ORDER BY: when different variants match different rows, which of their
            ' RowIDs comes back is not fixed.
            Sql &= "SELECT TOP 1 A." & RowID & " " & ControlChars.NewLine
            Sql &= "FROM " & TableName_ & " A" & ControlChars.NewLine
            Sql &= "WHERE (1 = 1)" & ControlChars.NewLine

            Sql &= "AND (A." & UniqueName & " = @" & UniqueName & ")" & ControlChars.NewLine

            Sql &= "AND ((A." & RowName & " = @" & RowName & ")" & ControlChars.NewLine
            Sql &= "OR (A." & RowName & " = @" & RowName & "_Farsi)" & ControlChars.NewLine
            Sql &= "OR (A." & RowName & " = @" & RowName & "_Farsi2)" & ControlChars.NewLine
            Sql &= "OR (A." & RowName & " = @" & RowName & "_Farsi3)" & ControlChars.NewLine
            Sql &= "OR (A." & RowName & " = @" & RowName & "_Arabic)" & ControlChars.NewLine
            Sql &= "OR (A." & RowName & " = @" & RowName & "_Arabic2)" & ControlChars.NewLine
            Sql &= "OR (A." & RowName & " = @" & RowName & "_Arabic3))" & ControlChars.NewLine

            Sql &= "" & ControlChars.NewLine

            Connection.Open()

            With Command
                .Connection = Connection
                .CommandType = CommandType.Text
                .CommandTimeout = 2000
                .CommandText = Sql

                .Parameters.AddWithValue("@" & UniqueName, UniqueName_)

                .Parameters.AddWithValue("@" & RowName, RowName_)
                .Parameters.AddWithValue("@" & RowName & "_Farsi", GetFarsi(RowName_))
                .Parameters.AddWithValue("@" & RowName & "_Farsi2", GetFarsi2(RowName_))
                .Parameters.AddWithValue("@" & RowName & "_Farsi3", GetFarsi3(RowName_))
                .Parameters.AddWithValue("@" & RowName & "_Arabic", GetArabic(RowName_))
                .Parameters.AddWithValue("@" & RowName & "_Arabic2", GetArabic2(RowName_))
                .Parameters.AddWithValue("@" & RowName & "_Arabic3", GetArabic3(RowName_))

            End With
            ' -1 is passed as the fallback to GetNumericValue, and -1 is also what stays in Result
            ' when an exception is caught.
            Result = Convert.ToInt64(GetNumericValue(Command.ExecuteScalar, -1D))

        Catch ex1 As SqlException

            LastErrorDesc_ = Msg.GetFarsiException(ex1)

        Catch ex As Exception
            LastErrorDesc_ = Err.Description
        Finally
            Command = Nothing
            If Connection.State = ConnectionState.Open Then
                Connection.Close()
            End If
        End Try

        Return Result

    End Function

    ''' <summary>
    ''' Returns the RowName for an id on its own connection, or "" when the read fails.
    ''' </summary>
    Public Function Get_RowName(ByVal RowID_ As Long) As String

        Dim Result As String = ""

        Dim Connection As SqlConnection = New SqlConnection(PublicVariables.CnString)
        Dim Command As New SqlCommand
        Try


            Dim Sql As String = ""

            Sql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & ControlChars.NewLine

            Sql &= "SELECT A." & RowName & " " & ControlChars.NewLine
            Sql &= "FROM " & TableName_ & " A" & ControlChars.NewLine
            Sql &= "WHERE (A." & RowID & "=@" & RowID & ")" & ControlChars.NewLine


            Sql &= "" & ControlChars.NewLine

            Connection.Open()

            With Command
                .Connection = Connection
                .CommandType = CommandType.Text
                .CommandTimeout = 2000
                .CommandText = Sql

                .Parameters.AddWithValue("@" & RowID, RowID_)

            End With
            ' "" is the fallback handed to GetStringValue for the scalar result, which is what
            ' comes back when no row has this RowID.
            Result = GetStringValue(Command.ExecuteScalar, "")

        Catch ex1 As SqlException

            LastErrorDesc_ = Msg.GetFarsiException(ex1)

        Catch ex As Exception
            LastErrorDesc_ = Err.Description
        Finally
            Command = Nothing
            If Connection.State = ConnectionState.Open Then
                Connection.Close()
            End If
        End Try

        Return Result

    End Function


End Class

End Namespace
