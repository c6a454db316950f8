Imports System.Data.SqlClient
Imports ERP_Common
Imports WelmeviaLibrary.WelmeviaValidation
Imports WelmeviaLibrary

Namespace Sale
Public Class SL_SaleCenter
    ''' <summary>
    ''' Prefix joined with a method name to fill Err_.ErrRutine, e.g.
    ''' "ERP_DatabaseLayer.Sale.SL_SaleCenter.Insert_", so a recorded error names the routine it
    ''' came from.
    ''' </summary>
    Const ClassFullName_ As String = "ERP_DatabaseLayer.Sale.SL_SaleCenter."

    ''' <summary>
    ''' These constants name the SL_SaleCenter table and its columns. The write methods pass them,
    ''' not literals, as the column lists handed to the SQL builder. Select_All and the uniqueness
    ''' checks spell the same names inline in their SQL text, so a column rename must be made in
    ''' both places.
    ''' </summary>
    Public Const TableName_ As String = "SL_SaleCenter"
    Public Const RowID As String = "RowID"
    Public Const GN_Company_ID As String = "GN_Company_ID"
    Public Const RowCode As String = "RowCode"
    Public Const RowCodeSort As String = "RowCodeSort"
    Public Const RowName As String = "RowName"
    Public Const IsActive As String = "IsActive"
    Public Const RowDesc As String = "RowDesc"
    'Audit Fields                     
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
    ''' Only Insert_, Update_ and Delete_ use this pair; the read methods open their own connection
    ''' from PublicVariables.CnString, so reads run outside this transaction. The parameterless
    ''' constructor leaves both as Nothing, and they must be set before a write. SqlCommand refuses
    ''' to execute without a connection, and that exception becomes a False return.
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
    ''' برای تراکنش
    ''' </summary>
    Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlClient.SqlConnection)
        ' The pair is kept for later write calls. The transaction must belong to this connection,
        ' because SqlClient rejects a command whose Transaction comes from another connection.
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub

    ''' <summary>
    ''' برای حالت بدون تراکنش
    ''' </summary>
    Sub New()

    End Sub

    ''' <summary>
    ''' Adds one row for the current company and user, taking the company, creator, date and time
    ''' from shared state and library calls rather than from the parameters. Returns True once
    ''' ExecuteNonQuery completes. On any exception it records the message, number and routine in
    ''' PublicVariables.Err_ and returns False instead of throwing, so callers must check the result
    ''' and then read Err_.
    ''' </summary>
    Public Function Insert_(ByVal RowCode_ As String, ByVal RowName_ As String,
        ByVal RowDesc_ As String, ByVal UniqueIdentifierValue_ As String) As Boolean

        Dim Return_Value As Boolean = False
        Dim SQEL_Sentence As New SqlClient.SqlCommand
        Try

            'GN_Company_ID
            Dim GN_Company_ID_ As Integer = PublicVariables.CurrentCompanyInfo_.RowID
            'RowCodeSort
            Dim RowCodeSort_ As String = ERP_Common.Common.Common.GetRowCodeSort(RowCode_, 10)
            'InsertedBy
            Dim InsertedBy_ As Integer = PublicVariables.CurrentUserInfo_.RowID
            'FDateInsert
            Dim FDateInsert_ As String = WelmeviaLibrary.FarsiDate.strFarsiDate
            'FTimeInsert
            Dim FTimeInsert_ As String = WelmeviaLibrary.Common.Common.MyFormatTime

            'Create CommandText
            Dim Custom_Fields As Object()
            ' Column names and values are kept in two arrays of nine entries (indexes 0 to 8)
            ' filled at the same positions. Adding a column means raising both ReDim bounds and
            ' writing both arrays at the same index. IsActive, UpdatedBy, the server date-time
            ' fields and RowUpdateVersion get no value from this call.
            ReDim Custom_Fields(8)
            Custom_Fields(0) = GN_Company_ID
            Custom_Fields(1) = RowCode
            Custom_Fields(2) = RowCodeSort
            Custom_Fields(3) = RowName
            Custom_Fields(4) = UniqueIdentifierValue
            Custom_Fields(5) = RowDesc
            Custom_Fields(6) = InsertedBy
            Custom_Fields(7) = FDateInsert
            Custom_Fields(8) = FTimeInsert

            Dim Custom_FieldsValue As Object()
            ReDim Custom_FieldsValue(8)
            Custom_FieldsValue(0) = GN_Company_ID_
            Custom_FieldsValue(1) = RowCode_
            Custom_FieldsValue(2) = RowCodeSort_
            Custom_FieldsValue(3) = RowName_
            Custom_FieldsValue(4) = UniqueIdentifierValue_
            Custom_FieldsValue(5) = RowDesc_
            Custom_FieldsValue(6) = InsertedBy_
            Custom_FieldsValue(7) = FDateInsert_
            Custom_FieldsValue(8) = FTimeInsert_

            ' The builder returns a new command that replaces the one created at declaration. The
            ' Finally block disposes whichever command the variable holds at that point.
            SQEL_Sentence = WelmeviaSQL.SQL_Builder.Build_Insert_Command(TableName_, Custom_Fields, Custom_FieldsValue)

            'Create Connection
            SQEL_Sentence.Connection = Connection_
            'Transaction
            SQEL_Sentence.Transaction = Transaction_
            ' Writes allow 300 seconds; the read methods allow 2000.
            SQEL_Sentence.CommandTimeout = 300

            ' The affected-row count is not checked, so success means only that no exception was
            ' raised.
            SQEL_Sentence.ExecuteNonQuery()

            Return_Value = True

        Catch Ex_SqlException As SqlClient.SqlException

            PublicVariables.Err_.ErrDesc = Ex_SqlException.Message
            ' ErrNumber joins the VB Err.Number and the SqlException ErrorCode with a slash, so it
            ' holds two numbers as text. The general branch below stores Err.Number alone.
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & Ex_SqlException.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Insert_"

        Catch ex As Exception

            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Insert_"

        Finally
            SQEL_Sentence.Dispose()
        End Try
        Return Return_Value

    End Function

    ''' <summary>
    ''' Rewrites the editable fields of the row with RowID_ and stamps the current user, Farsi date,
    ''' time and server time. GN_Company_ID is not in the column list, so an update never moves a
    ''' row to another company. Returns True when the command runs without an exception, even when
    ''' no row has that RowID; errors go to Err_ and give False.
    ''' </summary>
    Public Function Update_(ByVal RowID_ As Long, ByVal RowCode_ As String,
        ByVal RowName_ As String, ByVal RowDesc_ As String, ByVal IsActive_ As Boolean) As Boolean

        Dim Return_Value As Boolean = False
        Dim SQEL_Sentence As New SqlClient.SqlCommand
        Try

            'RowCodeSort
            Dim RowCodeSort_ As String = ERP_Common.Common.Common.GetRowCodeSort(RowCode_, 10)
            'UpdatedBy
            Dim UpdatedBy_ As Integer = PublicVariables.CurrentUserInfo_.RowID
            'FDateUpdate
            Dim FDateUpdate_ As String = WelmeviaLibrary.FarsiDate.strFarsiDate
            'FTimeUpdate
            Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime
            'UpdateServerDateTime
            Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
            'RowUpdateVersion
            Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (" & RowUpdateVersion & " + 1) "

            'Create CommandText
            Dim Custom_Fields As Object()
            ' The arrays hold ten entries, 0 to 9, in matching order. Entries 8 and 9 are not data
            ' values: they are SQL expression text behind the <<Sql_Keyword>> marker, GETDATE()
            ' and RowUpdateVersion + 1. Applied to a row stored at version 3, the second
            ' expression gives 4.
            ReDim Custom_Fields(9)
            Custom_Fields(0) = RowCode
            Custom_Fields(1) = RowCodeSort
            Custom_Fields(2) = RowName
            Custom_Fields(3) = IsActive
            Custom_Fields(4) = RowDesc
            Custom_Fields(5) = UpdatedBy
            Custom_Fields(6) = FDateUpdate
            Custom_Fields(7) = FTimeUpdate
            Custom_Fields(8) = UpdateServerDateTime
            Custom_Fields(9) = RowUpdateVersion

            Dim Custom_FieldsValue As Object()
            ReDim Custom_FieldsValue(9)
            Custom_FieldsValue(0) = RowCode_
            Custom_FieldsValue(1) = RowCodeSort_
            Custom_FieldsValue(2) = RowName_
            Custom_FieldsValue(3) = IsActive_
            Custom_FieldsValue(4) = RowDesc_
            Custom_FieldsValue(5) = UpdatedBy_
            Custom_FieldsValue(6) = FDateUpdate_
            Custom_FieldsValue(7) = FTimeUpdate_
            Custom_FieldsValue(8) = UpdateServerDateTime_
            Custom_FieldsValue(9) = RowUpdateVersion_

            ' The WHERE text names @RowID, which has no value until it is added to Parameters
            ' below. That AddWithValue must stay before ExecuteNonQuery.
            SQEL_Sentence = WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, Custom_Fields, Custom_FieldsValue,
                "(RowID = @RowID)")

            'Create Connection
            SQEL_Sentence.Connection = Connection_
            'Transaction
            SQEL_Sentence.Transaction = Transaction_
            SQEL_Sentence.CommandTimeout = 300

            SQEL_Sentence.Parameters.AddWithValue("@RowID", RowID_)
            SQEL_Sentence.ExecuteNonQuery()

            Return_Value = True

        Catch Ex_SqlException As SqlClient.SqlException

            PublicVariables.Err_.ErrDesc = Ex_SqlException.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & Ex_SqlException.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_"

        Catch ex As Exception

            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_"

        Finally
            SQEL_Sentence.Dispose()
        End Try
        Return Return_Value

    End Function

    ''' <summary>
    ''' Removes the row whose RowID equals RowID_, giving the builder RowID as the only column/value
    ''' pair. Like the other writes, it runs on Connection_ inside Transaction_. It reports True
    ''' when no exception occurs, whether or not a row matched, and reports failures through Err_
    ''' with a False result.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Long) As Boolean

        Dim Return_Value As Boolean = False
        Dim SQEL_Sentence As New SqlClient.SqlCommand
        Try

            Dim Custom_Fields As Object()
            ReDim Custom_Fields(0)
            Custom_Fields(0) = RowID

            Dim Custom_FieldsValue As Object()
            ReDim Custom_FieldsValue(0)
            Custom_FieldsValue(0) = RowID_

            SQEL_Sentence = WelmeviaSQL.SQL_Builder.Build_Delete_Command(TableName_, Custom_Fields, _
                Custom_FieldsValue)

            'Create Connection
            SQEL_Sentence.Connection = Connection_
            'Transaction
            SQEL_Sentence.Transaction = Transaction_
            SQEL_Sentence.CommandTimeout = 300

            SQEL_Sentence.ExecuteNonQuery()

            Return_Value = True

        Catch Ex_SqlException As SqlClient.SqlException

            PublicVariables.Err_.ErrDesc = Ex_SqlException.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & Ex_SqlException.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Delete_"

        Catch ex As Exception

            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Delete_"

        Finally
            SQEL_Sentence.Dispose()
        End Try
        Return Return_Value

    End Function

    ''' <summary>
    ''' Opens a connection of its own, fills a DataSet with every column of the matching row and
    ''' returns its first table, which is empty when no row has that RowID. Unlike the write
    ''' methods, it rethrows after recording the error in Err_, so callers get the exception rather
    ''' than a result.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable

        Dim DataAdapter1 As New SqlClient.SqlDataAdapter
        Dim DataSet1 As New DataSet
        Dim SqlConnection1 As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim SQEL_Sentence As New SqlClient.SqlCommand

        Try
            SqlConnection1.Open()

            SQEL_Sentence = WelmeviaSQL.SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")

            'Create Connection
            SQEL_Sentence.Connection = SqlConnection1
            SQEL_Sentence.CommandTimeout = 2000
            'PAramet
            SQEL_Sentence.Parameters.AddWithValue("@RowID", RowID_)

            DataAdapter1.SelectCommand = SQEL_Sentence
            DataAdapter1.Fill(DataSet1)

        Catch Ex_SqlException As SqlClient.SqlException

            PublicVariables.Err_.ErrDesc = Ex_SqlException.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & Ex_SqlException.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
            Throw

        Catch ex As Exception

            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
            Throw

        Finally
            SQEL_Sentence.Dispose()
            DataAdapter1.Dispose()

            ' Close runs in Finally on both success and failure. The state check skips Close when
            ' Open itself failed.
            If SqlConnection1.State = ConnectionState.Open Then SqlConnection1.Close()
        End Try

        Return DataSet1.Tables(0)

    End Function

    ''' <summary>
    ''' Returns the current company's rows, optionally limited by IsActive, with InsertedBy_N and
    ''' UpdatedBy_N holding user names from SC_UserInfo. The LEFT JOINs keep rows whose user id has
    ''' no match and leave those names null. Errors are rethrown after Err_ is filled.
    ''' </summary>
    Public Function Select_All(ByVal IsActive_ As ERP_Common.Enums.IsActive, _
        ByVal Where_ As String) As DataTable

        Dim DataAdapter1 As New SqlClient.SqlDataAdapter
        Dim DataSet1 As New DataSet
        Dim SqlConnection1 As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim SQEL_Sentence As New SqlClient.SqlCommand

        Try

            Dim Where_IsActive_ As String = ""
            ' An IsActive value outside these three cases leaves the filter empty, the same as
            ' All.
            Select Case IsActive_
                Case Enums.IsActive.All
                    Where_IsActive_ = ""
                Case Enums.IsActive.IsActive
                    Where_IsActive_ = "and (A.IsActive=1)"
                Case Enums.IsActive.IsNotActive
                    Where_IsActive_ = "and (A.IsActive=0)"
            End Select


            Dim SELECT_SqlStr As String = ""
            SELECT_SqlStr &= "SELECT A.*" & vbCrLf
            SELECT_SqlStr &= ",U1.RowName AS InsertedBy_N" & vbCrLf
            SELECT_SqlStr &= ",U2.RowName AS UpdatedBy_N" & vbCrLf
            SELECT_SqlStr &= "FROM SL_SaleCenter A" & vbCrLf
            SELECT_SqlStr &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
            SELECT_SqlStr &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
            SELECT_SqlStr &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SELECT_SqlStr &= Where_IsActive_ & vbCrLf

            Dim Sql_Str As String = ""
            ' The company query becomes derived table Q, so Where_ can filter on its columns,
            ' including the InsertedBy_N and UpdatedBy_N aliases. Where_ is pasted as raw text
            ' after WHERE (1=1), so it must be empty or start with AND, e.g. "AND (Q.IsActive =
            ' 1)". READ UNCOMMITTED lets rows written by other uncommitted transactions appear in
            ' the result.
            Sql_Str &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Sql_Str &= "SELECT * FROM " & vbCrLf
            Sql_Str &= "(" & SELECT_SqlStr & ")Q" & vbCrLf
            Sql_Str &= "WHERE (1=1) " & vbCrLf
            Sql_Str &= Where_ & vbCrLf
            Sql_Str &= vbCrLf

            SqlConnection1.Open()

            'Create Connection
            SQEL_Sentence.Connection = SqlConnection1
            SQEL_Sentence.CommandTimeout = 2000
            SQEL_Sentence.CommandType = CommandType.Text
            SQEL_Sentence.CommandText = Sql_Str
            'Pub Paramet
            SQEL_Sentence.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)

            DataAdapter1.SelectCommand = SQEL_Sentence
            DataAdapter1.Fill(DataSet1)

        Catch Ex_SqlException As SqlClient.SqlException

            PublicVariables.Err_.ErrDesc = Ex_SqlException.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & Ex_SqlException.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_All_"
            Throw

        Catch ex As Exception

            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_All_"
            Throw

        Finally
            SQEL_Sentence.Dispose()
            DataAdapter1.Dispose()

            If SqlConnection1.State = ConnectionState.Open Then SqlConnection1.Close()
        End Try

        Return DataSet1.Tables(0)

    End Function

    ''' <summary>
    ''' Counts rows of the current company whose RowCode equals RowCode_ or the text GetFarsi or
    ''' GetArabic returns for it, leaving out the row with RowID_ so an edited row does not clash
    ''' with itself. For a new row, pass a RowID that no row has. Returns True only when the count
    ''' is 0.
    ''' </summary>
    Public Function IsUnique_RowCode(ByVal RowCode_ As String, _
        ByVal RowID_ As Long) As Boolean

        Dim Return_Value As Boolean = False

        Dim SqlConnection1 As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim SqlCommand1 As New SqlClient.SqlCommand

        Try

            Dim Sql_Str As String = ""
            Sql_Str &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Sql_Str &= "SELECT COUNT(*) " & vbCrLf
            Sql_Str &= "FROM SL_SaleCenter A" & vbCrLf
            Sql_Str &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            Sql_Str &= "AND ((A.RowCode = @RowCode)" & vbCrLf
            Sql_Str &= "OR (A.RowCode = @RowCode_Farsi)" & vbCrLf
            Sql_Str &= "OR (A.RowCode = @RowCode_Arabic))" & vbCrLf
            Sql_Str &= "AND (A.RowID <> @RowID)" & vbCrLf
            Sql_Str &= vbCrLf

            'Open Connection
            SqlConnection1.Open()

            'Create Connection
            SqlCommand1.Connection = SqlConnection1
            SqlCommand1.CommandTimeout = 2000
            SqlCommand1.CommandType = CommandType.Text
            SqlCommand1.CommandText = Sql_Str
            'Pub Paramet
            With SqlCommand1
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@RowCode", RowCode_)
                .Parameters.AddWithValue("@RowCode_Farsi", WelmeviaValidation.Validating.GetFarsi(RowCode_))
                .Parameters.AddWithValue("@RowCode_Arabic", WelmeviaValidation.Validating.GetArabic(RowCode_))
                .Parameters.AddWithValue("@RowID", RowID_)

                ' Example: if "A1" exists only in row 5, checking "A1" with RowID 5 counts 0 and
                ' returns True. Checking it for a new row counts 1 and returns False.
                If Convert.ToInt64(WelmeviaValidation.Validating.GetNumericValue(SqlCommand1.ExecuteScalar, 0)) = 0 Then
                    Return_Value = True
                Else
                    Return_Value = False
                End If

            End With

        Catch Ex_SqlException As SqlException

            ' Errors are recorded but not rethrown, and the result stays False, so a failed check
            ' reads the same as a duplicate.
            PublicVariables.Err_.ErrDesc = Ex_SqlException.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & Ex_SqlException.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "IsUnique_RowCode"

        Catch ex As Exception

            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "IsUnique_RowCode"

        Finally
            ' The command is released by dropping the reference rather than by Dispose. The
            ' connection is closed here on every path.
            SqlCommand1 = Nothing
            If SqlConnection1.State = ConnectionState.Open Then SqlConnection1.Close()
        End Try

        Return Return_Value

    End Function

    ''' <summary>
    ''' Applies the same check as IsUnique_RowCode to RowName: the same Farsi and Arabic variants,
    ''' the same RowID exclusion and the same False result when the query fails.
    ''' </summary>
    Public Function IsUnique_RowName(ByVal RowName_ As String, _
        ByVal RowID_ As Long) As Boolean

        Dim Return_Value As Boolean = False

        Dim SqlConnection1 As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim SqlCommand1 As New SqlClient.SqlCommand

        Try

            Dim Sql_Str As String = ""
            Sql_Str &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Sql_Str &= "SELECT COUNT(*) " & vbCrLf
            Sql_Str &= "FROM SL_SaleCenter A" & vbCrLf
            Sql_Str &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            Sql_Str &= "AND ((A.RowName = @RowName)" & vbCrLf
            Sql_Str &= "OR (A.RowName = @RowName_Farsi)" & vbCrLf
            Sql_Str &= "OR (A.RowName = @RowName_Arabic))" & vbCrLf
            Sql_Str &= "AND (A.RowID <> @RowID)" & vbCrLf
            Sql_Str &= vbCrLf

            'Open Connection
            SqlConnection1.Open()

            'Create Connection
            SqlCommand1.Connection = SqlConnection1
            SqlCommand1.CommandTimeout = 2000
            SqlCommand1.CommandType = CommandType.Text
            SqlCommand1.CommandText = Sql_Str
            'Pub Paramet
            With SqlCommand1
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@RowName", RowName_)
                .Parameters.AddWithValue("@RowName_Farsi", WelmeviaValidation.Validating.GetFarsi(RowName_))
                .Parameters.AddWithValue("@RowName_Arabic", WelmeviaValidation.Validating.GetArabic(RowName_))
                .Parameters.AddWithValue("@RowID", RowID_)

                ' COUNT(*) returns a single row, so ExecuteScalar yields the count; any count
                ' above 0 means the name is taken.
                If Convert.ToInt64(WelmeviaValidation.Validating.GetNumericValue(SqlCommand1.ExecuteScalar, 0)) = 0 Then
                    Return_Value = True
                Else
                    Return_Value = False
                End If

            End With

        Catch Ex_SqlException As SqlException

            PublicVariables.Err_.ErrDesc = Ex_SqlException.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & Ex_SqlException.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "IsUnique_RowName"

        Catch ex As Exception

            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "IsUnique_RowName"

        Finally
            SqlCommand1 = Nothing
            If SqlConnection1.State = ConnectionState.Open Then SqlConnection1.Close()
        End Try

        Return Return_Value

    End Function

End Class
End Namespace
