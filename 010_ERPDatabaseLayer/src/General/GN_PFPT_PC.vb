' Reads and writes GN_PFPT_PC rows, each linking a GN_Person_GN_Fix_PersonType_ID to a
' GN_PersonCategory_ID within one company. Insert_ and Delete_ run on the Connection and
' Transaction the caller supplies, through the constructor or the properties, so they can join a
' larger unit of work. The read methods ignore those and open and close their own connection from
' CnString. Every method records failures in the shared Err_ object. Select_By_RowID then
' rethrows, while the others return a failure value (False, -1 or an empty string), so callers
' must check that value.
Option Strict On
Option Explicit On
Imports WelmeviaLibrary.WelmeviaSQL.SQL_Builder
Imports WelmeviaLibrary.Common.Common
Imports WelmeviaLibrary.WelmeviaValidation.Validating
Imports ERP_Common.PublicVariables
Imports ERP_Common.Permitions

Namespace General
Public Class GN_PFPT_PC
    ''' <summary>
    ''' Joined with the method name into Err_.ErrRutine, so a recorded error names the routine that
    ''' raised it.
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.General.GN_PFPT_PC."
    Public Const TableName_ As String = "GN_PFPT_PC"
    ''' <summary>
    ''' Column names of the table. Several are passed as field names to the SQL builder calls, so
    ''' each must match its database column exactly. IsActive, UpdatedBy, the update date and time
    ''' fields, the server date-time fields and RowUpdateVersion are not in Insert_'s column list.
    ''' </summary>
    Public Const RowID As String = "RowID"
    Public Const GN_Company_ID As String = "GN_Company_ID"
    Public Const GN_Person_GN_Fix_PersonType_ID As String = "GN_Person_GN_Fix_PersonType_ID"
    Public Const GN_PersonCategory_ID As String = "GN_PersonCategory_ID"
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
    ''' Used only by Insert_ and Delete_, which never open, commit or close it. If it is Nothing,
    ''' ExecuteNonQuery throws, the exception is caught and the method returns False.
    ''' </summary>
    Private Transaction_ As SqlClient.SqlTransaction
    Private Connection_ As SqlClient.SqlConnection

    Public Property Transaction() As SqlClient.SqlTransaction
        Get
            Return Transaction_
        End Get
        Set(ByVal value As SqlClient.SqlTransaction)
            Transaction_ = value
        End Set
    End Property

    Public Property Connection() As SqlClient.SqlConnection
        Get
            Return Connection_
        End Get
        Set(ByVal value As SqlClient.SqlConnection)
            Connection_ = value
        End Set
    End Property

    ''' <summary>
    ''' Constructor for write work: pass the open connection and, if one is wanted, the transaction
    ''' that Insert_ and Delete_ should join.
    ''' </summary>
    Public Sub New(ByVal _Transaction As SqlClient.SqlTransaction, ByVal _Connection As SqlClient.SqlConnection)
        Me.Transaction_ = _Transaction
        Me.Connection_ = _Connection
    End Sub

    ''' <summary>
    ''' Enough for the read methods, which build their own connection; Connection must be set before
    ''' Insert_ or Delete_ can succeed.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Adds one link row. The company and inserting user come from CurrentCompanyInfo_ and
    ''' CurrentUserInfo_, and the date and time strings come from strFarsiDate and MyFormatTime.
    ''' Returns True only if ExecuteNonQuery completes. Any exception leaves False and fills Err_.
    ''' </summary>
    Public Function Insert_( _
ByVal GN_Person_GN_Fix_PersonType_ID_ As Long, _
ByVal GN_PersonCategory_ID_ As Long, _
ByVal RowDesc_ As String, _
ByVal UniqueIdentifierValue_ As String) As Boolean
        Dim Result_ As Boolean = False


        Dim cmd_Insert_new As New SqlClient.SqlCommand

        Try

            ' CInt narrows both RowIDs to Integer. A value CInt cannot convert throws, is caught
            ' below and makes Insert_ return False before any SQL runs.
            Dim CurrentCompanyInfo_RowID_ As Integer = CInt(CurrentCompanyInfo_.RowID)
            Dim CurrentUserInfo_RowID_ As Integer = CInt(CurrentUserInfo_.RowID)
            Dim FDateInsert_ As String = WelmeviaLibrary.FarsiDate.strFarsiDate
            Dim FTimeInsert_ As String = MyFormatTime()

            ' The name array and value array pair up by position: the third name,
            ' GN_PersonCategory_ID, takes the third value, GN_PersonCategory_ID_. A column added
            ' to one array must be added at the same index in the other.
            cmd_Insert_new = Build_Insert_Command( _
      TableName_, _
      New Object() {GN_Company_ID, GN_Person_GN_Fix_PersonType_ID, GN_PersonCategory_ID, RowDesc, UniqueIdentifierValue, InsertedBy, FDateInsert, FTimeInsert}, _
      New Object() {CurrentCompanyInfo_RowID_, GN_Person_GN_Fix_PersonType_ID_, GN_PersonCategory_ID_, RowDesc_, UniqueIdentifierValue_, CurrentUserInfo_RowID_, FDateInsert_, FTimeInsert_})

            ' The command joins the caller's transaction, so the row lasts only if the caller
            ' commits it.
            cmd_Insert_new.Connection = Connection_
            cmd_Insert_new.Transaction = Transaction_

            ' Waits at most 300 seconds before timing out, which raises a SqlException handled
            ' below.
            cmd_Insert_new.CommandTimeout = 300
            cmd_Insert_new.ExecuteNonQuery()

            Result_ = True
        Catch SqlExp As SqlClient.SqlException
            ' ErrNumber holds the VB Err.Number and the SqlException ErrorCode together, in the
            ' form "number/code".
            Err_.ErrDesc = SqlExp.Message
            Err_.ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Insert_"
        Catch Exp As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = CStr(Err.Number)
            Err_.ErrRutine = ClassFullName_ & "Insert_"
        Finally

            ' The command is released whether or not the insert worked. The connection stays open
            ' because the caller owns it.
            cmd_Insert_new.Dispose()

        End Try

        Return Result_

    End Function

    ''' <summary>
    ''' Deletes the row with the given RowID on the caller's connection and transaction.
    ''' ExecuteNonQuery's affected-row count is ignored, so a RowID matching nothing still returns
    ''' True. False means an exception was recorded in Err_.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Long) As Boolean
        Dim Result_ As Boolean = False

        Dim CMD_Update As New SqlClient.SqlCommand()
        Try


            ' The builder receives RowID as the only filter column, paired with RowID_ by
            ' position.
            CMD_Update = Build_Delete_Command( _
     TableName_, _
     New Object() {RowID}, _
     New Object() {RowID_})


            CMD_Update.Connection = Connection_
            CMD_Update.Transaction = Transaction_

            CMD_Update.CommandTimeout = 300
            CMD_Update.ExecuteNonQuery()


            Result_ = True
        Catch SqlExp As SqlClient.SqlException
            Err_.ErrDesc = SqlExp.Message
            Err_.ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Delete_"
        Catch Exp As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = CStr(Err.Number)
            Err_.ErrRutine = ClassFullName_ & "Delete_"
        Finally
            CMD_Update.Dispose()
        End Try

        Return Result_
    End Function

    ''' <summary>
    ''' Returns all columns of the row with this RowID, using a private connection. A RowID with no
    ''' match gives an empty table rather than Nothing. Unlike the other methods, errors are
    ''' recorded in Err_ and then rethrown, so the caller must catch them.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable

        Dim Ds As New DataSet()
        Dim DA As New SqlClient.SqlDataAdapter
        Dim Cn As New SqlClient.SqlConnection(CnString)
        Dim CMD As New SqlClient.SqlCommand
        Try
            Cn.Open()

            ' The where text names the @RowID placeholder, so the parameter added two lines below
            ' must use exactly that name.
            CMD = Build_SelectAll_Command(TableName_, " RowID = @RowID")
            CMD.Connection = Cn
            ' Allows up to 2000 seconds, far longer than the 300 seconds used by the write
            ' methods.
            CMD.CommandTimeout = 2000
            CMD.Parameters.AddWithValue("@RowID", RowID_)


            DA.SelectCommand = CMD
            DA.Fill(Ds)


        Catch SqlExp As SqlClient.SqlException
            Err_.ErrDesc = SqlExp.Message
            Err_.ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
            Throw
        Catch Exp As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = CStr(Err.Number)
            Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
            Throw
        Finally

            CMD.Dispose()
            DA.Dispose()

            ' Closes only if Open succeeded, so a failed Open does not cause a second error inside
            ' Finally.
            If Cn.State = ConnectionState.Open Then
                Cn.Close()
            End If
        End Try

        ' After a successful Fill the first table exists, even with zero rows, so Tables(0) holds
        ' the selected row or an empty result.
        Return Ds.Tables(0)

    End Function

    ''' <summary>
    ''' Finds the RowID of the link row for this person-type ID in the current company whose
    ''' category has the given category type. Returns -1 when nothing matches and also on error, so
    ''' only Err_ tells the two apart. When several rows match, ExecuteScalar takes the first one
    ''' returned, and with no ORDER BY that row is not fixed.
    ''' </summary>
    Public Function Get_RowID(ByVal GN_Person_GN_Fix_PersonType_ID_ As Long, ByVal GN_PersonCategoryType_ID_ As Long) As Long

        Dim Result As Long = -1

        Dim Cn As New SqlClient.SqlConnection(CnString)
        Dim CMD As New SqlClient.SqlCommand

        Try

            Dim SQL As String = ""

            ' Dirty reads: the lookup is not blocked by other transactions' locks and can see rows
            ' they have not yet committed.
            SQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SQL &= "SELECT A.RowID " & vbCrLf
            SQL &= "FROM GN_PFPT_PC A" & vbCrLf
            ' The WHERE test on PC.GN_PersonCategoryType_ID fails for NULL, so link rows without a
            ' matching category are dropped, just as with an inner join.
            SQL &= "LEFT JOIN GN_PersonCategory PC ON A.GN_PersonCategory_ID = PC.RowID" & vbCrLf
            SQL &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SQL &= "AND (A.GN_Person_GN_Fix_PersonType_ID = @GN_Person_GN_Fix_PersonType_ID)" & vbCrLf
            SQL &= "AND (PC.GN_PersonCategoryType_ID = @GN_PersonCategoryType_ID)" & vbCrLf
            SQL &= "" & vbCrLf

            Cn.Open()

            CMD.Connection = Cn
            CMD.CommandTimeout = 2000

            CMD.CommandType = CommandType.Text
            CMD.CommandText = SQL

            With CMD
                ' The company filter comes from the global CurrentCompanyInfo_, so results are
                ' limited to the logged-in company.
                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@GN_Person_GN_Fix_PersonType_ID", GN_Person_GN_Fix_PersonType_ID_)
                .Parameters.AddWithValue("@GN_PersonCategoryType_ID", GN_PersonCategoryType_ID_)
            End With


            ' -1 is passed as GetNumericValue's fallback, the same value Result starts with.
            Result = CLng(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(CMD.ExecuteScalar(), -1))

        Catch SqlExp As SqlClient.SqlException
            Err_.ErrDesc = SqlExp.Message
            Err_.ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Get_RowID"
        Catch Exp As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = CStr(Err.Number)
            Err_.ErrRutine = ClassFullName_ & "Get_RowID"
        Finally

            CMD = Nothing
            ' The connection belongs to this method, so it is closed here once it has been opened.
            If Cn.State = ConnectionState.Open Then
                Cn.Close()
            End If
        End Try

        Return Result

    End Function

    ''' <summary>
    ''' Uses the same filter as Get_RowID but returns the linked GN_PersonCategory_ID, with -1 when
    ''' nothing matches or on error.
    ''' </summary>
    Public Function Get_GN_PersonCategory_ID(ByVal GN_Person_GN_Fix_PersonType_ID_ As Long, ByVal GN_PersonCategoryType_ID_ As Long) As Long

        Dim Result As Long = -1

        Dim Cn As New SqlClient.SqlConnection(CnString)
        Dim CMD As New SqlClient.SqlCommand

        Try

            Dim SQL As String = ""

            SQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SQL &= "SELECT A.GN_PersonCategory_ID " & vbCrLf
            SQL &= "FROM GN_PFPT_PC A" & vbCrLf
            SQL &= "LEFT JOIN GN_PersonCategory PC ON A.GN_PersonCategory_ID = PC.RowID" & vbCrLf
            SQL &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SQL &= "AND (A.GN_Person_GN_Fix_PersonType_ID = @GN_Person_GN_Fix_PersonType_ID)" & vbCrLf
            SQL &= "AND (PC.GN_PersonCategoryType_ID = @GN_PersonCategoryType_ID)" & vbCrLf
            SQL &= "" & vbCrLf

            Cn.Open()

            CMD.Connection = Cn
            CMD.CommandTimeout = 2000

            CMD.CommandType = CommandType.Text
            CMD.CommandText = SQL

            With CMD
                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@GN_Person_GN_Fix_PersonType_ID", GN_Person_GN_Fix_PersonType_ID_)
                .Parameters.AddWithValue("@GN_PersonCategoryType_ID", GN_PersonCategoryType_ID_)
            End With


            ' -1 is the fallback given to GetNumericValue, matching the starting value of Result.
            Result = CLng(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(CMD.ExecuteScalar(), -1))

        Catch SqlExp As SqlClient.SqlException
            Err_.ErrDesc = SqlExp.Message
            Err_.ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Get_GN_PersonCategory_ID"
        Catch Exp As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = CStr(Err.Number)
            Err_.ErrRutine = ClassFullName_ & "Get_GN_PersonCategory_ID"
        Finally

            CMD = Nothing
            If Cn.State = ConnectionState.Open Then
                Cn.Close()
            End If
        End Try

        Return Result

    End Function

    ''' <summary>
    ''' Uses the same filter but returns the matched category's FullRowCode, with an empty string
    ''' when nothing matches or on error.
    ''' </summary>
    Public Function Get_GN_PersonCategory_ID_C(ByVal GN_Person_GN_Fix_PersonType_ID_ As Long, ByVal GN_PersonCategoryType_ID_ As Long) As String

        Dim Result As String = ""

        Dim Cn As New SqlClient.SqlConnection(CnString)
        Dim CMD As New SqlClient.SqlCommand

        Try

            Dim SQL As String = ""

            SQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SQL &= "SELECT PC.FullRowCode " & vbCrLf
            SQL &= "FROM GN_PFPT_PC A" & vbCrLf
            SQL &= "LEFT JOIN GN_PersonCategory PC ON A.GN_PersonCategory_ID = PC.RowID" & vbCrLf
            SQL &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SQL &= "AND (A.GN_Person_GN_Fix_PersonType_ID = @GN_Person_GN_Fix_PersonType_ID)" & vbCrLf
            SQL &= "AND (PC.GN_PersonCategoryType_ID = @GN_PersonCategoryType_ID)" & vbCrLf
            SQL &= "" & vbCrLf

            Cn.Open()

            CMD.Connection = Cn
            CMD.CommandTimeout = 2000

            CMD.CommandType = CommandType.Text
            CMD.CommandText = SQL

            With CMD
                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@GN_Person_GN_Fix_PersonType_ID", GN_Person_GN_Fix_PersonType_ID_)
                .Parameters.AddWithValue("@GN_PersonCategoryType_ID", GN_PersonCategoryType_ID_)
            End With


            ' The empty string passed to GetStringValue matches Result's starting value.
            Result = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(CMD.ExecuteScalar(), "")

        Catch SqlExp As SqlClient.SqlException
            Err_.ErrDesc = SqlExp.Message
            Err_.ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Get_GN_PersonCategory_ID_C"
        Catch Exp As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = CStr(Err.Number)
            Err_.ErrRutine = ClassFullName_ & "Get_GN_PersonCategory_ID_C"
        Finally

            CMD = Nothing
            If Cn.State = ConnectionState.Open Then
                Cn.Close()
            End If
        End Try

        Return Result

    End Function

    ''' <summary>
    ''' Uses the same filter as the lookups above but returns the matched category's FullRowName,
    ''' with an empty string when nothing matches or on error.
    ''' </summary>
    Public Function Get_GN_PersonCategory_ID_N(ByVal GN_Person_GN_Fix_PersonType_ID_ As Long, ByVal GN_PersonCategoryType_ID_ As Long) As String

        Dim Result As String = ""

        Dim Cn As New SqlClient.SqlConnection(CnString)
        Dim CMD As New SqlClient.SqlCommand

        Try

            Dim SQL As String = ""

            SQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SQL &= "SELECT PC.FullRowName " & vbCrLf
            SQL &= "FROM GN_PFPT_PC A" & vbCrLf
            SQL &= "LEFT JOIN GN_PersonCategory PC ON A.GN_PersonCategory_ID = PC.RowID" & vbCrLf
            SQL &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SQL &= "AND (A.GN_Person_GN_Fix_PersonType_ID = @GN_Person_GN_Fix_PersonType_ID)" & vbCrLf
            SQL &= "AND (PC.GN_PersonCategoryType_ID = @GN_PersonCategoryType_ID)" & vbCrLf
            SQL &= "" & vbCrLf

            Cn.Open()

            CMD.Connection = Cn
            CMD.CommandTimeout = 2000

            CMD.CommandType = CommandType.Text
            CMD.CommandText = SQL

            With CMD
                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@GN_Person_GN_Fix_PersonType_ID", GN_Person_GN_Fix_PersonType_ID_)
                .Parameters.AddWithValue("@GN_PersonCategoryType_ID", GN_PersonCategoryType_ID_)
            End With


            ' The empty string passed to GetStringValue matches Result's starting value.
            Result = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(CMD.ExecuteScalar(), "")

        Catch SqlExp As SqlClient.SqlException
            Err_.ErrDesc = SqlExp.Message
            Err_.ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Get_GN_PersonCategory_ID_N"
        Catch Exp As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = CStr(Err.Number)
            Err_.ErrRutine = ClassFullName_ & "Get_GN_PersonCategory_ID_N"
        Finally

            CMD = Nothing
            If Cn.State = ConnectionState.Open Then
                Cn.Close()
            End If
        End Try

        Return Result

    End Function


End Class

End Namespace
