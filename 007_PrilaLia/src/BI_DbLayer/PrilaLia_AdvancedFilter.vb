Imports System.Data.SqlClient
Imports WelmeviaLibrary

Namespace BI_DbLayer
''' <summary>
''' A report's advanced filters: one row a field, a condition (FrmBI.AdvancedFilterConditionType) with
''' up to two values. FieldType is the area of the field ("Rows", "Columns", "Filter" or "Data").
''' </summary>
Public Class PrilaLia_AdvancedFilter

    ''' <summary>
    ''' Used by the builder calls and by AddColumnsIfNotExist. The SQL text in CreateTableIfNotExist
    ''' and Select_All writes the table name out itself, so a rename must change both.
    ''' </summary>
    Public Const TableName_ As String = "PrilaLia_AdvancedFilter"

    ''' <summary>
    ''' These constants are the column names given to WelmeviaSQL.SQL_Builder and to the default
    ''' constraints. They must match the columns in CREATE TABLE.
    ''' </summary>
    Public Const RowID As String = "RowID"
    Public Const PrilaLia_Report_ID As String = "PrilaLia_Report_ID"
    Public Const FieldType As String = "FieldType"
    Public Const FieldName As String = "FieldName"
    Public Const ConditionType As String = "ConditionType"
    Public Const FilterValue1 As String = "FilterValue1"
    Public Const FilterValue2 As String = "FilterValue2"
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
    ''' Only Insert_ and Delete_By_PrilaLia_Report_ID use this pair. The other methods open their
    ''' own connection from CnString, outside any caller transaction.
    ''' </summary>
    Private Transaction_ As SqlTransaction
    Private Connection_ As SqlConnection

    ''' <summary>
    ''' The caller opens the connection and later commits or rolls back the transaction. This class
    ''' only attaches its commands to them.
    ''' </summary>
    Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
        Me.Transaction_ = _Transaction
        Me.Connection_ = _Connection
    End Sub

    ''' <summary>
    ''' This leaves the connection and transaction Nothing. It suits only the methods that open
    ''' their own connection: CreateTableIfNotExist, AddColumnsIfNotExist and Select_All.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Creates the table only when the object lookup finds none, so it can run on every start.
    ''' PrilaLia_Report must already exist because of the foreign key. Failures return nothing and
    ''' are left in LastErrorDesc_.
    ''' </summary>
    Public Sub CreateTableIfNotExist()

        Dim Connection As New SqlConnection(CnString)
        Dim Command As New SqlCommand()

        Try

            Dim SqlStr As String = ""
            SqlStr &= "IF (SELECT COUNT(*) FROM SYSOBJECTS WHERE id=OBJECT_ID('PrilaLia_AdvancedFilter','U')) = 0" & vbCrLf
            SqlStr &= "BEGIN" & vbCrLf
            SqlStr &= "CREATE TABLE PrilaLia_AdvancedFilter" & vbCrLf
            SqlStr &= "(" & vbCrLf

            SqlStr &= "RowID bigint identity not null" & vbCrLf
            SqlStr &= ",PrilaLia_Report_ID bigint not null " & vbCrLf
            SqlStr &= ",FieldType nvarchar(10) null   " & vbCrLf
            SqlStr &= ",FieldName nvarchar(200) null " & vbCrLf
            SqlStr &= ",ConditionType smallint null " & vbCrLf
            SqlStr &= ",FilterValue1 nvarchar(200) null " & vbCrLf
            SqlStr &= ",FilterValue2 nvarchar(200) null " & vbCrLf
            SqlStr &= ",IsActive bit not null " & vbCrLf
            SqlStr &= ",RowDesc nvarchar(500) null " & vbCrLf
            SqlStr &= ",InsertedBy smallint null " & vbCrLf
            SqlStr &= ",UpdatedBy smallint null " & vbCrLf
            SqlStr &= ",FDateInsert char(10) null " & vbCrLf
            SqlStr &= ",FDateUpdate char(10) null " & vbCrLf
            SqlStr &= ",FTimeInsert char(5) null " & vbCrLf
            SqlStr &= ",FTimeUpdate char(5) null " & vbCrLf
            SqlStr &= ",InsertServerDateTime datetime null " & vbCrLf
            SqlStr &= ",UpdateServerDateTime datetime null " & vbCrLf
            SqlStr &= ",RowUpdateVersion smallint null" & vbTab & vbCrLf
            SqlStr &= ",UniqueIdentifierValue uniqueidentifier null " & vbCrLf
            SqlStr &= ",constraint PK_PrilaLia_AdvancedFilter primary key clustered (RowID) " & vbCrLf
            ' Deleting a row of PrilaLia_Report also deletes all its advanced filters.
            SqlStr &= ",constraint FK_PrilaLia_AdvancedFilter_PrilaLia_Report foreign key (PrilaLia_Report_ID) references PrilaLia_Report(RowID) ON DELETE CASCADE " & vbCrLf

            SqlStr &= ")" & vbCrLf
            SqlStr &= "END" & vbCrLf
            SqlStr &= "" & vbCrLf

            Connection.Open()

            With Command
                .Connection = Connection
                .CommandType = CommandType.Text
                ' CommandTimeout is in seconds, so the create may run up to 2000 seconds.
                .CommandTimeout = 2000
                .CommandText = SqlStr
            End With

            Command.ExecuteNonQuery()


        Catch ex As SqlException
            LastErrorDesc_ = Msg.GetFarsiException(ex)
        Catch ex As System.Exception
            LastErrorDesc_ = Err.Description
        Finally

            Command.Dispose()

            If Connection.State = ConnectionState.Open Then Connection.Close()

        End Try

    End Sub

    ''' <summary>
    ''' Run after CreateTableIfNotExist. Insert_ never supplies IsActive, InsertServerDateTime or
    ''' RowUpdateVersion, and IsActive is NOT NULL, so inserts depend on these defaults of 1,
    ''' getdate() and 1.
    ''' </summary>
    Public Sub AddColumnsIfNotExist()

        Dim Connection As New SqlConnection(CnString)

        Try

            Connection.Open()

            ' All three constraints are added in one transaction and committed together after the
            ' last one.
            Dim Transaction As SqlTransaction = Connection.BeginTransaction
            Dim GeneralOperations As New PrilaLia.SharedSQL.GeneralOperations(Transaction, Connection)

            GeneralOperations.ALTER_TABLE_ADD_Default_Constraint(TableName_, IsActive, "DF_PrilaLia_AdvancedFilter_IsActive", "1")
            GeneralOperations.ALTER_TABLE_ADD_Default_Constraint(TableName_, InsertServerDateTime, "DF_PrilaLia_AdvancedFilter_InsertServerDateTime", "getdate()")
            GeneralOperations.ALTER_TABLE_ADD_Default_Constraint(TableName_, RowUpdateVersion, "DF_PrilaLia_AdvancedFilter_RowUpdateVersion", "1")

            Transaction.Commit()


        Catch ex As SqlException
            LastErrorDesc_ = Msg.GetFarsiException(ex)
        Catch ex As System.Exception
            LastErrorDesc_ = Err.Description
        Finally

            If Connection.State = ConnectionState.Open Then Connection.Close()

        End Try

    End Sub

    ''' <summary>
    ''' Adds one filter row within the caller's transaction, stamped with the current user's RowID
    ''' and the Persian date and time. It returns True on success and False on any error, whose text
    ''' goes to LastErrorDesc_.
    ''' </summary>
    Public Function Insert_(ByVal PrilaLia_Report_ID_ As Long _
                            , ByVal FieldType_ As String _
                            , ByVal FieldName_ As String _
                            , ByVal ConditionType_ As Integer _
                            , ByVal FilterValue1_ As String _
                            , ByVal FilterValue2_ As String _
                            , ByVal RowDesc_ As String _
                            , ByVal UniqueIdentifierValue_ As String _
                            ) As Boolean

        Dim Command As New SqlCommand()
        Dim Retval As Boolean = False

        Try

            Dim InsertedBy_ As Integer = CurrentUserInfo_.RowID
            Dim FDateInsert_ As String = FarsiDate.strFarsiDate
            Dim FTimeInsert_ As String = Common.Common.MyFormatTime()

            ' Fields and Fieldsvalue are paired by position, so they must keep the same order and
            ' length. Here that is eleven names matched to eleven values.
            Dim Fields() As Object = {PrilaLia_Report_ID _
                                      , FieldType _
                                      , FieldName _
                                      , ConditionType _
                                      , FilterValue1 _
                                      , FilterValue2 _
                                      , RowDesc _
                                      , InsertedBy _
                                      , FDateInsert _
                                      , FTimeInsert _
                                      , UniqueIdentifierValue _
                                      }

            Dim Fieldsvalue() As Object = {PrilaLia_Report_ID_ _
                                           , FieldType_ _
                                           , FieldName_ _
                                           , ConditionType_ _
                                           , FilterValue1_ _
                                           , FilterValue2_ _
                                           , RowDesc_ _
                                           , InsertedBy_ _
                                           , FDateInsert_ _
                                           , FTimeInsert_ _
                                           , UniqueIdentifierValue_ _
                                           }

            ' The builder returns a new command from the two arrays. Connection and transaction
            ' are attached after building, so the constructor with two arguments is required.
            Command = WelmeviaSQL.SQL_Builder.Build_Insert_Command(TableName_, Fields, Fieldsvalue)
            With Command
                .CommandTimeout = 300
                .Connection = Connection_
                .Transaction = Transaction_
            End With
            Command.ExecuteNonQuery()

            Retval = True

        Catch ex As SqlException
            LastErrorDesc_ = Msg.GetFarsiException(ex)
        Catch ex As System.Exception
            LastErrorDesc_ = Err.Description
        Finally
            Command.Dispose()
        End Try

        Return Retval

    End Function

    ''' <summary>
    ''' Deletes every filter of the given report within the caller's transaction. It returns True
    ''' even when no row matched, because zero affected rows raises no error.
    ''' </summary>
    Public Function Delete_By_PrilaLia_Report_ID(ByVal PrilaLia_Report_ID_ As Long) As Boolean

        Dim Command As New SqlCommand()
        Dim Retval As Boolean = False

        Try

            Dim Fields() As Object = {PrilaLia_Report_ID}
            Dim Fieldsvalue() As Object = {PrilaLia_Report_ID_}

            Command = WelmeviaSQL.SQL_Builder.Build_Delete_Command(TableName_, Fields, Fieldsvalue)
            With Command
                .CommandTimeout = 300
                .Connection = Connection_
                .Transaction = Transaction_
            End With
            Command.ExecuteNonQuery()

            Retval = True

        Catch ex As SqlException
            LastErrorDesc_ = Msg.GetFarsiException(ex)
        Catch ex As System.Exception
            LastErrorDesc_ = Err.Description
        Finally
            Command.Dispose()
        End Try

        Return Retval

    End Function

    ''' <summary>
    ''' Returns the filters of one report and one area, for example FieldType "Rows". On any error
    ''' it returns an empty DataTable and sets LastErrorDesc_.
    ''' </summary>
    Public Function Select_All(ByVal IsActive_ As Enums.IsActive _
                               , ByVal PrilaLia_Report_ID_ As Long _
                               , ByVal FieldType_ As String _
                               , ByVal Where_ As String _
                               ) As DataTable

        Dim Dataset As New DataSet
        Dim Result As New DataTable
        Dim Adapter As New SqlClient.SqlDataAdapter
        Dim Connection As New SqlConnection(CnString)
        Dim Command As New SqlCommand

        Try

            ' A value outside the three cases keeps the empty condition, which behaves like
            ' ShowAll.
            Dim Field_IsActive As String = ""
            Select Case IsActive_
                Case Enums.IsActive.ShowAll
                    Field_IsActive = ""
                Case Enums.IsActive.ShowActive
                    Field_IsActive = "and (A.IsActive=1)"
                Case Enums.IsActive.ShowInActive
                    Field_IsActive = "and (A.IsActive=0)"
            End Select

            Dim sql As String = ""
            sql &= "SELECT A.*" & vbCrLf
            sql &= "FROM PrilaLia_AdvancedFilter A" & vbCrLf
            sql &= "WHERE (1=1)" & vbCrLf
            sql &= "AND (A.PrilaLia_Report_ID = @PrilaLia_Report_ID)" & vbCrLf
            sql &= "AND (A.FieldType = @FieldType)" & vbCrLf
            sql &= Field_IsActive & vbCrLf


            ' The filtered query is wrapped as Q so that Where_ can add conditions on its columns.
            ' Where_ is appended as raw SQL and must begin with AND (or be empty).
            Dim Str As String = ""
            ' READ UNCOMMITTED lets the read skip waiting on other transactions' locks. It can
            ' then return rows that are not yet committed.
            Str &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Str &= "SELECT * FROM " & vbCrLf
            Str &= "(" & sql & ")Q" & vbCrLf
            Str &= "WHERE (1=1) " & vbCrLf
            Str &= Where_ & vbCrLf
            Str &= "" & vbCrLf

            Connection.Open()

            With Command
                .Connection = Connection
                .CommandType = CommandType.Text
                .CommandTimeout = 2000
                .CommandText = Str
                ' The report ID and area go in as parameters. Only Where_ is joined into the text.
                .Parameters.AddWithValue("@PrilaLia_Report_ID", PrilaLia_Report_ID_)
                .Parameters.AddWithValue("@FieldType", FieldType_)
            End With

            Adapter.SelectCommand = Command
            Adapter.Fill(Dataset)
            ' The single SELECT fills the first table of the DataSet, and that table is returned.
            Result = Dataset.Tables(0)

        Catch ex As SqlException
            LastErrorDesc_ = Msg.GetFarsiException(ex)
        Catch ex As System.Exception
            LastErrorDesc_ = Err.Description
        Finally
            Command.Dispose()
            Adapter.Dispose()
            Dataset.Dispose()
            If Connection.State = ConnectionState.Open Then Connection.Close()
        End Try

        Return Result

    End Function

End Class
End Namespace
