Imports System

Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.SqlDbType
Imports WelmeviaLibrary.FarsiDate
Imports WelmeviaLibrary.Common
Imports WelmeviaLibrary.WelmeviaValidation
Imports WelmeviaLibrary.WelmeviaSQL
Imports ERP_Common
Imports ERP_Common.Enums
Imports ERP_Common.PublicVariables
Imports ERP_Common.AppErrors

Namespace CommodityManagement

''' <summary>
''' Reads and writes rows of the CM_MeasureGroup table for the current company and records any
''' failure in Err_ instead of throwing. Insert_, Update_ and Delete_ run commands built by
''' SQL_Builder on the connection and transaction that the caller supplies, so these must be set
''' before any of them is called. The select methods and IsUnique_RowName open their own connection
''' from CnString and close it afterwards, so they do not take part in that transaction. Company and
''' user ids come from CurrentCompanyInfo_ and CurrentUserInfo_. A failure shows up as False or an
''' empty DataTable, with the message, number and routine name left in Err_.
''' </summary>
Public Class CM_MeasureGroup
#Region "Common code"
    ''' <summary>
    ''' Prefix joined to each method name to fill Err_.ErrRutine, e.g.
    ''' "ERP_DatabaseLayer.CommodityManagement.CM_MeasureGroup.Insert_".
    ''' </summary>
    Const ClassFullName_ As String = "ERP_DatabaseLayer.CommodityManagement.CM_MeasureGroup."
    ''' <summary>
    ''' Column name constants fed to SQL_Builder as field lists; each must match a real column of
    ''' the table.
    ''' </summary>
    Public Const TableName_ As String = "CM_MeasureGroup"
    Public Const RowID As String = "RowID"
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


    ''' <summary>
    ''' Stores the connection and transaction used only by Insert_, Update_ and Delete_.
    ''' </summary>
    Public Sub New(ByVal _Transaction As SqlClient.SqlTransaction, ByVal _Connection As SqlClient.SqlConnection)
        Me.Transaction_ = _Transaction
        Me.Connection_ = _Connection
    End Sub
    ''' <summary>
    ''' Leaves Connection and Transaction as Nothing; a write called before they are set fails in
    ''' ExecuteNonQuery, and that error is recorded in Err_ with False returned.
    ''' </summary>
    Public Sub New()

    End Sub

    Dim Transaction_ As SqlClient.SqlTransaction
    Public Property Transaction() As SqlClient.SqlTransaction
        Get
            Return Me.Transaction_
        End Get
        Set(ByVal Value As SqlClient.SqlTransaction)
            Me.Transaction_ = Value
        End Set
    End Property

    Dim Connection_ As SqlClient.SqlConnection
    Public Property Connection() As SqlClient.SqlConnection
        Get
            Return Me.Connection_
        End Get
        Set(ByVal Value As SqlClient.SqlConnection)
            Me.Connection_ = Value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Returns True once ExecuteNonQuery completes without an exception; the affected row count is
    ''' not checked.
    ''' </summary>
    Public Function Insert_(ByVal RowName_ As String, ByVal RowDesc_ As String, ByVal UniqueIdentifierValue_ As String) As Boolean
        Dim Ret As Boolean = False
        Dim Comm_ As New SqlClient.SqlCommand

        Try

            Dim sCompID As Integer = CurrentCompanyInfo_.RowID
            Dim sUserID As Integer = CurrentUserInfo_.RowID
            Dim FDateInsert_ As String = strFarsiDate
            Dim FTimeInsert_ As String = MyFormatTime()
            ' Fields and Values are paired by position, so both arrays must keep the same length
            ' and order; e.g. the third value, RowDesc_, goes to the third column, RowDesc.
            Dim Fields() = {GN_Company_ID, RowName, RowDesc, UniqueIdentifierValue, InsertedBy, FDateInsert, FTimeInsert}
            Dim Values() = {sCompID, RowName_, RowDesc_, UniqueIdentifierValue_, sUserID, FDateInsert_, FTimeInsert_}

            Comm_ = SQL_Builder.Build_Insert_Command(TableName_, Fields, Values)
            Comm_.Connection = Me.Connection_
            Comm_.Transaction = Me.Transaction_
            ' Timeout is in seconds, so writes may run for up to five minutes.
            Comm_.CommandTimeout = 300
            Comm_.ExecuteNonQuery()
            Ret = True

        Catch SqlExc As SqlClient.SqlException
            Err_.ErrDesc = SqlExc.Message
            Err_.ErrNumber = Err.Number & "/" & SqlExc.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Insert_"
        Catch Exc As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Insert_"
        Finally
            ' Runs on both success and failure, so the command is released on every path.
            Comm_.Dispose()
        End Try

        Return Ret
    End Function

    ''' <summary>
    ''' Changes name, description and active flag and stamps the updater, date and time; returns
    ''' True even when RowID_ matches no row, since the affected row count is not checked.
    ''' </summary>
    Public Function Update_(ByVal RowID_ As Long _
                    , ByVal RowName_ As String _
                    , ByVal RowDesc_ As String _
                    , ByVal IsActive_ As Boolean) As Boolean
        Dim Ret As Boolean = False
        Dim Comm_ As New SqlClient.SqlCommand

        Try

            Dim sUserID As Integer = CurrentUserInfo_.RowID
            Dim FDateUpdate_ As String = strFarsiDate
            Dim FTimeUpdate_ As String = MyFormatTime()
            ' These two values carry SQL expressions prefixed with Sql_Keyword, so the server
            ' clock and the stored version are used instead of client-side values.
            Dim UpdateServerDateTime_ As String = Sql_Keyword & " GETDATE() "
            ' Each successful update raises the stored version by one, e.g. from 3 to 4.
            Dim RowUpdateVersion_ As String = Sql_Keyword & " (RowUpdateVersion + 1) "
            Dim Fields() = {RowName, IsActive, RowDesc, UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime, RowUpdateVersion}
            Dim Values() = {RowName_, IsActive_, RowDesc_, sUserID, FDateUpdate_, FTimeUpdate_, UpdateServerDateTime_, RowUpdateVersion_}

            ' The where text names @RowID, so the parameter added below must use exactly that
            ' name.
            Comm_ = SQL_Builder.Build_Update_Command(TableName_, Fields, Values, "(RowID = @RowID)")
            Comm_.Connection = Me.Connection_
            Comm_.Transaction = Me.Transaction_
            Comm_.CommandTimeout = 300
            Comm_.Parameters.AddWithValue("@RowID", RowID_)
            Comm_.ExecuteNonQuery()
            Ret = True

        Catch SqlExc As SqlClient.SqlException
            Err_.ErrDesc = SqlExc.Message
            Err_.ErrNumber = Err.Number & "/" & SqlExc.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Update_"
        Catch Exc As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Update_"
        Finally
            Comm_.Dispose()
        End Try

        Return Ret
    End Function

    ''' <summary>
    ''' Deletes the row whose RowID equals RowID_; a missing row still gives True.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Long) As Boolean
        Dim Ret As Boolean = False
        Dim Comm_ As New SqlClient.SqlCommand

        Try

            Dim Fields() = {RowID}
            Dim Values() As Object = {RowID_}

            Comm_ = SQL_Builder.Build_Delete_Command(TableName_, Fields, Values)
            Comm_.Connection = Me.Connection_
            Comm_.Transaction = Me.Transaction_
            Comm_.CommandTimeout = 300
            Comm_.ExecuteNonQuery()
            Ret = True

        Catch SqlExc As SqlClient.SqlException
            Err_.ErrDesc = SqlExc.Message
            Err_.ErrNumber = Err.Number & "/" & SqlExc.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Delete_"
        Catch Exc As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Delete_"
        Finally
            Comm_.Dispose()
        End Try

        Return Ret
    End Function

    ''' <summary>
    ''' Reads one row by id with a fresh connection and no company filter, so any company's row can
    ''' be returned.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable
        Dim ds_ As New DataSet
        Dim da_ As New SqlClient.SqlDataAdapter
        Dim Cn_ As New SqlClient.SqlConnection(CnString)
        Dim Comm_ As New SqlClient.SqlCommand

        Try
            
            Cn_.Open()
            Comm_ = SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
            Comm_.Connection = Cn_
            ' Reads allow up to 2000 seconds, far more than the writes.
            Comm_.CommandTimeout = 2000
            Comm_.Parameters.AddWithValue("@RowID", RowID_)
            da_.SelectCommand = Comm_
            da_.Fill(ds_)
            
        Catch SqlExc As SqlClient.SqlException
            Err_.ErrDesc = SqlExc.Message
            Err_.ErrNumber = Err.Number & "/" & SqlExc.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
        Catch Exc As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
        Finally
            Comm_.Dispose()
            da_.Dispose()
            ' Only an opened connection is closed; if Open failed, the state stays Closed and
            ' nothing more is done.
            If Cn_.State = ConnectionState.Open Then Cn_.Close()
        End Try

        ' When Fill never ran because of an error, an empty table named after the table is
        ' returned, so callers never get Nothing.
        If ds_.Tables.Count = 0 Then Return New DataTable(TableName_)
        Return ds_.Tables(0)
    End Function

    ''' <summary>
    ''' Lists the current company's rows with the names of the users who inserted and last updated
    ''' each one, filtered by active state, by the caller's Where_ and sorted by SortFileds_.
    ''' </summary>
    Public Function Select_All(ByVal IsActive_ As Enums.IsActive, ByVal Where_ As String, ByVal SortFileds_ As String) As DataTable
        Dim ds_ As New DataSet
        Dim da_ As New SqlClient.SqlDataAdapter
        Dim Cn_ As New SqlClient.SqlConnection(CnString)
        Dim Comm_ As New SqlClient.SqlCommand

        Try

            Dim ExtraFiled = ""
            ' None adds no condition; Active and DeActive add a test on A.IsActive to the inner
            ' WHERE.
            Select Case IsActive_
                Case Enums.IsActive.None
                    ExtraFiled = ""
                Case Enums.IsActive.Active
                    ExtraFiled = "and (A.IsActive=1)"
                Case Enums.IsActive.DeActive
                    ExtraFiled = "and (A.IsActive=0)"
            End Select
            ' LEFT JOINs keep rows whose InsertedBy or UpdatedBy has no matching user; the name
            ' columns are then Null.
            Dim _MainSelect As String = ""
            _MainSelect &= "SELECT A.*" & vbCrLf
            _MainSelect &= ",U1.RowName AS InsertedBy_N" & vbCrLf
            _MainSelect &= ",U2.RowName AS UpdatedBy_N" & vbCrLf

            _MainSelect &= "FROM CM_MeasureGroup A " & vbCrLf
            _MainSelect &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
            _MainSelect &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf

            _MainSelect &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            _MainSelect &= ExtraFiled & vbCrLf


            ' Wrapping the inner query as Q lets Where_ and SortFileds_ use the alias columns
            ' InsertedBy_N and UpdatedBy_N.
            Dim STR_ = ""
            ' Dirty reads are allowed, so uncommitted rows from other sessions can appear.
            STR_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf

            STR_ &= "SELECT * FROM " & vbCrLf
            STR_ &= "(" & _MainSelect & ")Q" & vbCrLf
            ' Where_ is appended after WHERE (1=1), so it must be empty or start with AND, e.g.
            ' "AND (Q.RowName LIKE N'A%')".
            STR_ &= "WHERE (1=1) " & vbCrLf
            STR_ &= Where_ & vbCrLf
            ' ORDER BY is added only for non-blank text; a Nothing SortFileds_ throws in Trim,
            ' which is recorded in Err_ and gives the empty table.
            If SortFileds_.Trim.Length > 0 Then
                STR_ &= "ORDER BY " & SortFileds_ & vbCrLf
            End If
            STR_ &= vbCrLf

            Cn_.Open()
            Comm_.Connection = Cn_
            Comm_.CommandTimeout = 2000
            Comm_.CommandType = CommandType.Text
            Comm_.CommandText = STR_
            Comm_.Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)

            da_.SelectCommand = Comm_
            da_.Fill(ds_)
        Catch SqlExc As SqlClient.SqlException
            Err_.ErrDesc = SqlExc.Message
            Err_.ErrNumber = Err.Number & "/" & SqlExc.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Select_All"
        Catch Exc As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Select_All"
        Finally
            Comm_.Dispose()
            da_.Dispose()
            If Cn_.State = ConnectionState.Open Then Cn_.Close()
        End Try

        If ds_.Tables.Count = 0 Then Return New DataTable(TableName_)
        Return ds_.Tables(0)
    End Function

    ''' <summary>
    ''' Returns True when no other row of the current company has RowName_ or its GetFarsi or
    ''' GetArabic form as its name. RowID_ is excluded so that an edited row does not clash with
    ''' itself; for a new row, pass an id that no row has. An error also yields False, so a failure
    ''' reads as a duplicate.
    ''' </summary>
    Public Function IsUnique_RowName(ByVal RowName_ As String, ByVal RowID_ As Long) As Boolean
        Dim Ret As Boolean = False
        Dim Cn_ As New SqlClient.SqlConnection(CnString)
        Dim Comm_ As New SqlClient.SqlCommand
        Try
            Dim Str_ = ""
            Str_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Str_ &= "SELECT COUNT(*) " & vbCrLf
            Str_ &= "FROM CM_MeasureGroup A" & vbCrLf
            Str_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            Str_ &= "AND ((A.RowName = @RowName)" & vbCrLf
            Str_ &= "OR (A.RowName = @RowName_Farsi)" & vbCrLf
            Str_ &= "OR (A.RowName = @RowName_Arabic))" & vbCrLf
            Str_ &= "AND (A.RowID <> @RowID)" & vbCrLf
            Str_ &= vbCrLf


            Cn_.Open()
            Comm_.Connection = Cn_
            Comm_.CommandTimeout = 2000
            Comm_.CommandType = CommandType.Text
            Comm_.CommandText = Str_
            With Comm_
                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@RowName", RowName_)
                .Parameters.AddWithValue("@RowName_Farsi", GetFarsi(RowName_))
                .Parameters.AddWithValue("@RowName_Arabic", GetArabic(RowName_))
                .Parameters.AddWithValue("@RowID", RowID_)
                ' The COUNT goes through GetNumericValue with 0 as the fallback and is converted
                ' to Int64; only a count of 0 means unique.
                If Convert.ToInt64(GetNumericValue(Comm_.ExecuteScalar, 0D)) = 0 Then
                    Ret = True
                Else
                    Ret = False
                End If
            End With
        Catch SqlExc As SqlClient.SqlException
            Err_.ErrDesc = SqlExc.Message
            Err_.ErrNumber = Err.Number & "/" & SqlExc.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "IsUnique_RowName"
        Catch Exc As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "IsUnique_RowName"
        Finally
            Comm_ = Nothing
            ' The connection is closed whether or not the query succeeded.
            If Cn_.State = ConnectionState.Open Then Cn_.Close()
        End Try
        Return Ret
    End Function

End Class

End Namespace
