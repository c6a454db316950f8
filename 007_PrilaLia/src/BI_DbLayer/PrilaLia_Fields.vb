Imports System.Data.SqlClient
Imports WelmeviaLibrary
Imports WelmeviaLibrary.WelmeviaSQL

Namespace BI_DbLayer
''' <summary>
''' Reads and writes the report field-definition table: it creates the table, adds its default
''' constraints, inserts and deletes rows, and selects them into DataTables. Insert_, Delete_ and
''' Delete_By_PrilaLia_Report_ID run on the Connection and Transaction that the caller supplies
''' through the constructor or the properties, and they never commit, so the caller owns opening,
''' committing and closing. The schema and select methods open their own connection from CnString
''' and close it in Finally. Every method catches its exceptions and stores the text in
''' LastErrorDesc_, returning False or an empty DataTable instead of throwing. CreateTableIfNotExist
''' must run before AddColumnsIfNotExist, and Insert_ depends on the defaults that
''' AddColumnsIfNotExist adds.
''' </summary>
Public Class PrilaLia_Fields
    Public Const TableName_ As String = "PrilaLia_Fields"

    ''' <summary>
    ''' Column-name constants used to build the SQL in this class; each must match a column created
    ''' in CreateTableIfNotExist.
    ''' </summary>
    Public Const RowID As String = "RowID"
    Public Const PrilaLia_Report_ID As String = "PrilaLia_Report_ID"
    Public Const FieldType As String = "FieldType"
    Public Const FieldName As String = "FieldName"
    Public Const FieldCaption As String = "FieldCaption"
    Public Const FieldDataType As String = "FieldDataType"
    Public Const FilterTypeIndex As String = "FilterTypeIndex"
    Public Const AggregateFunction As String = "AggregateFunction"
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
    ''' Used only by the three write methods; the select and schema methods ignore them and use
    ''' their own connection.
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

    Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub

    ''' <summary>
    ''' Leaves Transaction and Connection as Nothing, so they must be set before any write method is
    ''' called; otherwise ExecuteNonQuery throws, the error is caught, and the method returns False.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Builds a single batch that creates the table only when it is missing, so calling it again on
    ''' an existing database does nothing.
    ''' </summary>
    Public Sub CreateTableIfNotExist()
        Dim Cn As New SqlConnection(CnString)
        Dim Cm As New SqlCommand
        Try
            Dim SQL As String = ""
            ' OBJECT_ID with type 'U' matches only user tables, and a count of 0 means the table
            ' is absent.
            SQL &= "IF (SELECT COUNT(*) FROM SYSOBJECTS WHERE id=OBJECT_ID('" & TableName_ & "','U')) = 0" & vbCrLf
            SQL &= "BEGIN" & vbCrLf
            SQL &= "CREATE TABLE PrilaLia_Fields" & vbCrLf
            SQL &= "(" & vbCrLf
            SQL &= "RowID bigint identity not null" & vbCrLf
            SQL &= ",PrilaLia_Report_ID bigint not null " & vbCrLf
            SQL &= ",FieldType nvarchar(10) null   " & vbCrLf
            SQL &= ",FieldName nvarchar(200) null " & vbCrLf
            SQL &= ",FieldCaption nvarchar(200) null " & vbCrLf
            SQL &= ",FieldDataType nvarchar(200) null " & vbCrLf
            SQL &= ",FilterTypeIndex smallint null " & vbCrLf
            SQL &= ",AggregateFunction nvarchar(50) null " & vbCrLf
            ' NOT NULL with no default here, yet Insert_ never supplies IsActive, so inserts fail
            ' until AddColumnsIfNotExist has added DF_PrilaLia_Fields_IsActive.
            SQL &= ",IsActive bit not null " & vbCrLf
            SQL &= ",RowDesc nvarchar(500) null " & vbCrLf
            SQL &= ",InsertedBy smallint null " & vbCrLf
            SQL &= ",UpdatedBy smallint null " & vbCrLf
            ' These fixed widths hold the texts from FarsiDate.strFarsiDate and
            ' Common.Common.MyFormatTime that Insert_ writes; longer texts would make the insert
            ' fail.
            SQL &= ",FDateInsert char(10) null " & vbCrLf
            SQL &= ",FDateUpdate char(10) null " & vbCrLf
            SQL &= ",FTimeInsert char(5) null " & vbCrLf
            SQL &= ",FTimeUpdate char(5) null " & vbCrLf
            SQL &= ",InsertServerDateTime datetime null " & vbCrLf
            SQL &= ",UpdateServerDateTime datetime null " & vbCrLf
            SQL &= ",RowUpdateVersion smallint null" & vbTab & vbCrLf
            SQL &= ",UniqueIdentifierValue uniqueidentifier null " & vbCrLf
            SQL &= ",constraint PK_PrilaLia_Fields primary key clustered (RowID) " & vbCrLf
            ' PrilaLia_Report must already exist for the CREATE to succeed, and deleting a report
            ' row removes its field rows through the cascade.
            SQL &= ",constraint FK_PrilaLia_Fields_PrilaLia_Report foreign key (PrilaLia_Report_ID) references PrilaLia_Report(RowID) ON DELETE CASCADE " & vbCrLf
            SQL &= ")" & vbCrLf
            SQL &= "END" & vbCrLf
            SQL &= "" & vbCrLf

            Cn.Open()

            With Cm
                .Connection = Cn
                .CommandType = CommandType.Text
                ' Timeout is in seconds.
                .CommandTimeout = 2000
                .CommandText = SQL
            End With

            Cm.ExecuteNonQuery()


        Catch Ex As SqlException
            ' SQL Server errors are converted by Msg.GetFarsiException; any other exception keeps
            ' its Err.Description, and nothing is rethrown.
            LastErrorDesc_ = Msg.GetFarsiException(Ex)
        Catch ex As Exception
            LastErrorDesc_ = Err.Description
        Finally
            Cm.Dispose()

            ' Runs on success and on failure, so the connection opened above is never left open.
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Despite the name, this adds default constraints rather than columns, running all three calls
    ''' on a fresh connection inside one transaction.
    ''' </summary>
    Public Sub AddColumnsIfNotExist()
        Dim Cn As New SqlConnection(CnString)
        Dim Cm As New SqlCommand

        Try

            Cn.Open()

            Dim Tr As SqlTransaction = Cn.BeginTransaction
            Dim Operations As New SharedSQL.GeneralOperations(Tr, Cn)
            ' The defaults fill the columns that Insert_ leaves out: new rows start active (1),
            ' stamped with the server time (getdate()), and at version 1.
            Operations.ALTER_TABLE_ADD_Default_Constraint(TableName_, PrilaLia_Fields.IsActive, "DF_PrilaLia_Fields_IsActive", "1")
            Operations.ALTER_TABLE_ADD_Default_Constraint(TableName_, PrilaLia_Fields.InsertServerDateTime, "DF_PrilaLia_Fields_InsertServerDateTime", "getdate()")
            Operations.ALTER_TABLE_ADD_Default_Constraint(TableName_, PrilaLia_Fields.RowUpdateVersion, "DF_PrilaLia_Fields_RowUpdateVersion", "1")

            ' Commit is reached only if all three calls succeed; on an exception it is skipped,
            ' and closing the connection in Finally rolls the pending transaction back.
            Tr.Commit()

        Catch Ex As SqlException
            LastErrorDesc_ = Msg.GetFarsiException(Ex)
        Catch ex As Exception
            LastErrorDesc_ = Err.Description
        Finally
            Cm.Dispose()
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Adds one field row inside the caller's transaction and returns True only after
    ''' ExecuteNonQuery completes.
    ''' </summary>
    Public Function Insert_(ByVal PrilaLia_Report_ID_ As Long, ByVal FieldType_ As String, _
                            ByVal FieldName_ As String, ByVal FieldCaption_ As String, _
                            ByVal FieldDataType_ As String, _
                            ByVal FilterTypeIndex_ As Integer, _
                            ByVal AggregateFunction_ As String, ByVal RowDesc_ As String, _
                            ByVal UniqueIdentifierValue_ As String) As Boolean

        Dim Result As Boolean = False
        Dim Cm As New SqlCommand

        Try
            ' InsertedBy is a smallint column, so a user RowID outside -32768 to 32767 makes the
            ' insert fail and return False.
            Dim InsertedBy_ As Integer = CInt(CurrentUserInfo_.RowID)
            Dim FDateInsert_ As String = FarsiDate.strFarsiDate
            Dim FTimeInsert_ As String = Common.Common.MyFormatTime

            ' FieldList and ValueList are paired by position and both have 12 entries. Reordering
            ' one without the other writes values into the wrong columns.
            Dim FieldList() As Object = {PrilaLia_Report_ID, FieldType, FieldName, _
                                        FieldCaption, FieldDataType, FilterTypeIndex, AggregateFunction, _
                                        RowDesc, InsertedBy, FDateInsert, FTimeInsert, _
                                        UniqueIdentifierValue}

            Dim ValueList() As Object = {PrilaLia_Report_ID_, FieldType_, FieldName_, _
                                        FieldCaption_, FieldDataType_, FilterTypeIndex_, AggregateFunction_, _
                                        RowDesc_, InsertedBy_, FDateInsert_, FTimeInsert_, _
                                        UniqueIdentifierValue_}

            Cm = SQL_Builder.Build_Insert_Command(TableName_, FieldList, ValueList)

            With Cm
                .CommandTimeout = 300
                ' Uses the caller's connection and transaction; the row is only permanent once the
                ' caller commits.
                .Connection = Connection_
                .Transaction = Transaction_
            End With

            Cm.ExecuteNonQuery()
            Result = True

        Catch Ex As SqlException
            LastErrorDesc_ = Msg.GetFarsiException(Ex)
        Catch ex As Exception
            LastErrorDesc_ = Err.Description
        Finally
            ' Runs on success and on failure; the caller's connection is left open.
            Cm.Dispose()
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Deletes by RowID in the caller's transaction; Result is True even when no row matched,
    ''' because the affected count is not checked.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Long) As Boolean
        Dim Result As Boolean = False
        Dim Cm As New SqlCommand

        Try
            Dim FieldList() As Object = {RowID}
            Dim ValueList() As Object = {RowID_}

            Cm = SQL_Builder.Build_Delete_Command(TableName_, FieldList, ValueList)

            With Cm
                .CommandTimeout = 300
                .Connection = Connection_
                .Transaction = Transaction_
                .ExecuteNonQuery()
            End With

            Result = True

        Catch Ex As SqlException
            LastErrorDesc_ = Msg.GetFarsiException(Ex)
        Catch ex As Exception
            LastErrorDesc_ = Err.Description
        Finally
            Cm.Dispose()
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Removes every field of one report in the caller's transaction, which is the same set of rows
    ''' the foreign-key cascade removes when the report itself is deleted.
    ''' </summary>
    Public Function Delete_By_PrilaLia_Report_ID(ByVal PrilaLia_Report_ID_ As Long) As Boolean
        Dim Result As Boolean = False
        Dim Cm As New SqlCommand

        Try
            Dim FieldList() As Object = {PrilaLia_Report_ID}
            Dim ValueList() As Object = {PrilaLia_Report_ID_}

            Cm = SQL_Builder.Build_Delete_Command(TableName_, FieldList, ValueList)

            With Cm
                .CommandTimeout = 300
                .Connection = Connection_
                .Transaction = Transaction_
                .ExecuteNonQuery()
            End With

            Result = True

        Catch Ex As SqlException
            LastErrorDesc_ = Msg.GetFarsiException(Ex)
        Catch ex As Exception
            LastErrorDesc_ = Err.Description
        Finally
            Cm.Dispose()
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Reads outside the caller's transaction on its own connection; on any error it returns the
    ''' empty DataTable created at the start.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable
        Dim Ds As New DataSet()
        Dim Result As New DataTable
        Dim Da As New SqlDataAdapter
        Dim Cn As New SqlConnection(CnString)
        Dim Cm As New SqlCommand

        Try

            Cn.Open()
            ' The RowID value is sent as the @RowID parameter rather than concatenated into the
            ' text.
            Cm = SQL_Builder.Build_SelectAll_Command(TableName_, RowID & " = @RowID")

            With Cm
                .CommandTimeout = 2000
                .Connection = Cn
                .Parameters.AddWithValue("@RowID", RowID_)
            End With

            Da.SelectCommand = Cm
            Da.Fill(Ds)
            Result = Ds.Tables(0)

        Catch Ex As SqlException
            LastErrorDesc_ = Msg.GetFarsiException(Ex)
        Catch ex As Exception
            LastErrorDesc_ = Err.Description
        Finally
            Cm.Dispose()
            Ds.Dispose()
            Da.Dispose()
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Returns the rows of one report and one FieldType, filtered by active state, with Where_
    ''' appended as extra text.
    ''' </summary>
    Public Function Select_All(ByVal IsActive_ As Enums.IsActive, ByVal PrilaLia_Report_ID_ As Long, _
                               ByVal FieldType_ As String, _
                               ByVal Where_ As String) As DataTable
        Dim Ds As New DataSet()
        Dim Result As New DataTable
        Dim Da As New SqlDataAdapter
        Dim Cn As New SqlConnection(CnString)
        Dim Cm As New SqlCommand

        Try
            Dim StrIsActive As String = ""

            ' For example, ShowActive adds "and (A.IsActive=1)" to the inner query, and ShowAll
            ' adds nothing, so both active and inactive rows are returned.
            Select Case IsActive_
                Case Enums.IsActive.ShowAll
                    StrIsActive = ""
                Case Enums.IsActive.ShowActive
                    StrIsActive = "and (A.IsActive=1)"
                Case Enums.IsActive.ShowInActive
                    StrIsActive = "and (A.IsActive=0)"
            End Select

            Dim InnerSQL As String = ""
            InnerSQL &= "SELECT A.*" & vbCrLf
            InnerSQL &= "FROM PrilaLia_Fields A" & vbCrLf
            ' "(1=1)" is always true, so each following clause can start with AND whether or not
            ' any other filters come before it.
            InnerSQL &= "WHERE (1=1)" & vbCrLf
            ' The report ID and the FieldType are always required filters and are bound as
            ' parameters below.
            InnerSQL &= "AND (A.PrilaLia_Report_ID = @PrilaLia_Report_ID)" & vbCrLf
            InnerSQL &= "AND (A.FieldType = @FieldType)" & vbCrLf
            InnerSQL &= StrIsActive & vbCrLf

            Dim SQL As String = ""
            ' Reads do not wait on locks and can include rows from uncommitted transactions, such
            ' as an Insert_ the caller has not yet committed.
            SQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SQL &= "SELECT * FROM " & vbCrLf
            ' The inner query is wrapped as Q so that Where_ can filter on Q's columns without the
            ' A alias.
            SQL &= "(" & InnerSQL & ")Q" & vbCrLf
            SQL &= "WHERE (1=1) " & vbCrLf
            ' Where_ must begin with AND or OR. For example, "AND (FieldCaption IS NOT NULL)"
            ' produces "WHERE (1=1) AND (FieldCaption IS NOT NULL)", while an empty string leaves
            ' only "(1=1)".
            SQL &= Where_ & vbCrLf
            SQL &= "" & vbCrLf

            Cn.Open()
            With Cm
                .Connection = Cn
                .CommandType = CommandType.Text
                .CommandTimeout = 2000
                .CommandText = SQL

                .Parameters.AddWithValue("@PrilaLia_Report_ID", PrilaLia_Report_ID_)
                .Parameters.AddWithValue("@FieldType", FieldType_)

            End With

            Da.SelectCommand = Cm
            Da.Fill(Ds)
            ' Ds.Tables(0) is the only result set the batch returns, because the SET statement
            ' produces no rows.
            Result = Ds.Tables(0)

        Catch Ex As SqlException
            LastErrorDesc_ = Msg.GetFarsiException(Ex)
        Catch ex As Exception
            LastErrorDesc_ = Err.Description
        Finally
            Cm.Dispose()
            Da.Dispose()
            Ds.Dispose()
            ' Closes the connection on both success and error, so each call opens and closes its
            ' own connection.
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try

        Return Result
    End Function
End Class
End Namespace
