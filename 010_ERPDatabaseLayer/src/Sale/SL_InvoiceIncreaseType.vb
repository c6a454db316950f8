Imports ERP_Common
Imports ERP_Common.PublicVariables
Imports WelmeviaLibrary.WelmeviaValidation
Imports WelmeviaLibrary.WelmeviaSQL.SQL_Executer
Imports WelmeviaLibrary.WelmeviaSQL.SQL_Builder
Imports System.Data.SqlClient
Imports WelmeviaLibrary

Namespace Sale
''' <summary>
''' Reads and writes the SL_InvoiceIncreaseType table for the current company. Insert_, Update_ and
''' Delete_ run on the caller-supplied Connection and Transaction, so both must be set first, either
''' by the two-argument constructor or by the properties. Select_By_RowID, Select_All and
''' IsUnique_RowName ignore those and open their own connection from CnString. Company and user IDs
''' come from the shared CurrentCompanyInfo_ and CurrentUserInfo_, which must be filled before any
''' call. Every method records failures in Err_; write methods and IsUnique_RowName then return
''' False, while the select methods rethrow.
''' </summary>
Public Class SL_InvoiceIncreaseType

#Region " Fields "
    ''' <summary>
    ''' Prefix for Err_.ErrRutine; each catch block appends its method name, giving e.g.
    ''' "ERP_DatabaseLayer.Sale.SL_InvoiceIncreaseType.Update_".
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Sale.SL_InvoiceIncreaseType."

    'Table name
    Public Const TableName_ As String = "SL_InvoiceIncreaseType"

    'Table fields names
    'SL_InvoiceIncreaseType.RowID
    Public Const RowID As String = "RowID"
    'SL_InvoiceIncreaseType.GN_Company_ID
    Public Const GN_Company_ID As String = "GN_Company_ID"
    'SL_InvoiceIncreaseType.RowName
    Public Const RowName As String = "RowName"
    'SL_InvoiceIncreaseType.IsActive
    Public Const IsActive As String = "IsActive"
    'SL_InvoiceIncreaseType.RowDesc
    Public Const RowDesc As String = "RowDesc"
    'SL_InvoiceIncreaseType.InsertedBy
    Public Const InsertedBy As String = "InsertedBy"
    'SL_InvoiceIncreaseType.UpdatedBy
    Public Const UpdatedBy As String = "UpdatedBy"
    'SL_InvoiceIncreaseType.FDateInsert
    Public Const FDateInsert As String = "FDateInsert"
    'SL_InvoiceIncreaseType.FDateUpdate
    Public Const FDateUpdate As String = "FDateUpdate"
    'SL_InvoiceIncreaseType.FTimeInsert
    Public Const FTimeInsert As String = "FTimeInsert"
    'SL_InvoiceIncreaseType.FTimeUpdate
    Public Const FTimeUpdate As String = "FTimeUpdate"
    'SL_InvoiceIncreaseType.InsertServerDateTime
    Public Const InsertServerDateTime As String = "InsertServerDateTime"
    'SL_InvoiceIncreaseType.UpdateServerDateTime
    Public Const UpdateServerDateTime As String = "UpdateServerDateTime"
    'SL_InvoiceIncreaseType.RowUpdateVersion
    Public Const RowUpdateVersion As String = "RowUpdateVersion"
    'SL_InvoiceIncreaseType.UniqueIdentifierValue
    Public Const UniqueIdentifierValue As String = "UniqueIdentifierValue"


#End Region

#Region " Properties "

    ''' <summary>
    ''' Attached to every write command; the parameterless constructor leaves it and Connection_ as
    ''' Nothing.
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
    ''' Must be open before a write method runs, since Insert_, Update_ and Delete_ execute on it
    ''' without opening it.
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

#End Region

#Region " Constructors "

    ''' <summary>
    ''' Binds the write methods to an existing connection and transaction so several writes can be
    ''' committed or rolled back together by the caller.
    ''' </summary>
    Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub

    Public Sub New()
    End Sub

#End Region

#Region " Methods "

    ''' <summary>
    ''' Adds one row stamped with the current company, user, local date and time. RowID, IsActive,
    ''' RowUpdateVersion and InsertServerDateTime are not supplied here. Returns True only if
    ''' ExecuteNonQuery raised no exception.
    ''' </summary>
    Public Function Insert_( _
        ByVal RowName_ As String _
        , ByVal RowDesc_ As String _
        , ByVal UniqueIdentifierValue_ As String _
    ) As Boolean

        Dim ReturnValue As Boolean = False
        Dim Command As New SqlClient.SqlCommand

        Try

            ' Taken from the shared session objects, not from the arguments, so a row always lands
            ' in the company that is current at call time.
            Dim _GN_Company_ID As Integer = CurrentCompanyInfo_.RowID
            Dim _InsertedBy As Integer = CurrentUserInfo_.RowID

            ' The insert date and time are stored as strings built on the client, not by the
            ' server.
            Dim _FDateInsert As String = FarsiDate.strFarsiDate
            Dim _FTimeInsert As String = WelmeviaLibrary.Common.Common.MyFormatTime()


            ' Columns and values are paired by position; both arrays hold seven entries (indexes 0
            ' to 6), so adding a column means adding it at the same index in both.
            Dim ColumnsArray As Object() = New Object(6) {GN_Company_ID, RowName, RowDesc, UniqueIdentifierValue, InsertedBy _
             , FDateInsert, FTimeInsert _
            }

            Dim ValuesArray As Object() = New Object(6) {_GN_Company_ID, RowName_, RowDesc_, UniqueIdentifierValue_, _InsertedBy _
             , _FDateInsert, _FTimeInsert _
            }

            ' The builder returns a new command; connection, transaction and timeout must be set
            ' on it afterwards.
            Command = Build_Insert_Command(TableName_, ColumnsArray, ValuesArray)
            Command.Connection = Connection_
            Command.Transaction = Transaction_
            ' Timeout is in seconds (five minutes).
            Command.CommandTimeout = 300

            Command.ExecuteNonQuery()

            ReturnValue = True

        Catch ex As SqlException
            ' For SQL errors ErrNumber joins the VB Err.Number and the exception's ErrorCode with
            ' a slash, e.g. "5/<ErrorCode>".
            With Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Insert_"
            End With

        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Insert_"
            End With

        Finally
            Command.Dispose()
        End Try

        ' Stays False whenever either catch block ran.
        Return ReturnValue

    End Function

    ''' <summary>
    ''' Rewrites name, description and active flag of the row with RowID_, plus the update audit
    ''' columns. As with Insert_, True means no exception, not that a row was found.
    ''' </summary>
    Public Function Update_( _
        ByVal RowID_ As Int64 _
        , ByVal RowName_ As String _
        , ByVal RowDesc_ As String _
        , ByVal IsActive_ As Boolean _
    ) As Boolean

        Dim ReturnValue As Boolean = False
        Dim Command As New SqlClient.SqlCommand

        Try

            Dim _UpdatedBy As Integer = CurrentUserInfo_.RowID

            Dim _FDateUpdate As String = FarsiDate.strFarsiDate
            Dim _FTimeUpdate As String = WelmeviaLibrary.Common.Common.MyFormatTime()

            ' The server clock and the version bump are given as SQL expression text behind the
            ' <<Sql_Keyword>> marker, not as computed values. The new version is therefore derived
            ' from the row's stored RowUpdateVersion, e.g. 4 becomes 5.
            Dim _nowTime As String = "<<Sql_Keyword>> GETDATE() "
            Dim _VersionPlus As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "


            ' Eight columns paired by index with the eight values below; UpdateServerDateTime and
            ' RowUpdateVersion sit at indexes 6 and 7 to match _nowTime and _VersionPlus.
            Dim ColumnsArray As Object() = New Object(7) {RowName _
             , IsActive, RowDesc, UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime _
             , RowUpdateVersion _
            }
            Dim ValuesArray As Object() = New Object(7) {RowName_ _
             , IsActive_, RowDesc_, _UpdatedBy, _FDateUpdate, _FTimeUpdate, _nowTime _
             , _VersionPlus _
            }

            ' The where text names @RowID, which the builder does not fill from the arrays; it is
            ' added as a parameter below.
            Command = Build_Update_Command(TableName_, ColumnsArray, ValuesArray, "(RowID = @RowID)")
            Command.Connection = Connection_
            Command.Transaction = Transaction_
            Command.CommandTimeout = 300

            ' The parameter must be added before execution or the command fails. The affected-row
            ' count is ignored, so an unknown RowID still returns True.
            Command.Parameters.AddWithValue("@RowID", RowID_)
            Command.ExecuteNonQuery()

            ReturnValue = True
        Catch ex As SqlException
            With Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Update_"
            End With

        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Update_"
            End With

        Finally
            Command.Dispose()
        End Try

        Return ReturnValue

    End Function

    ''' <summary>
    ''' Deletes by RowID through the builder's column/value pairing. A RowID matching no row still
    ''' returns True.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Int64) As Boolean

        Dim ReturnValue As Boolean = False
        Dim Command As New SqlClient.SqlCommand

        Try

            '@RowID
            Dim ColumnsArray As Object() = New Object(0) {RowID}
            ' One-element arrays: RowID is the only filter column.
            Dim ValuesArray As Object() = New Object(0) {RowID_}
            Command = Build_Delete_Command(TableName_, ColumnsArray, ValuesArray)
            Command.Connection = Connection_
            Command.Transaction = Transaction_
            Command.CommandTimeout = 300

            Command.ExecuteNonQuery()

            ReturnValue = True
        Catch ex As SqlException
            With Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Delete_"
            End With

        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Delete_"
            End With

        Finally
            Command.Dispose()
        End Try

        Return ReturnValue

    End Function

    ''' <summary>
    ''' Returns the row with RowID_ as a one-row table, or an empty table if none matches. It reads
    ''' through its own connection, so it does not run in the Transaction used by the write methods.
    ''' Errors are recorded in Err_ and rethrown.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Int64) As DataTable

        Dim dataset_ As New DataSet
        Dim dataAdapter_ As New SqlClient.SqlDataAdapter

        Dim cn = New SqlClient.SqlConnection(CnString)
        Dim cmd As New SqlClient.SqlCommand

        Try

            cn.Open()

            cmd = Build_SelectAll_Command(TableName_, "RowID = @RowID")
            cmd.Connection = cn
            ' Reads use a much longer timeout, 2000 seconds, than writes.
            cmd.CommandTimeout = 2000

            cmd.Parameters.AddWithValue("@RowID", RowID_)

            dataAdapter_.SelectCommand = cmd
            dataAdapter_.Fill(dataset_)


        Catch ex As SqlException
            With Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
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
            cmd.Dispose()
            dataAdapter_.Dispose()
            ' Close only when Open succeeded; if cn.Open threw, the state is not Open and nothing
            ' is closed.
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try

        ' Fill creates the table from the result's columns even when no row matches, so Tables(0)
        ' exists after a successful Fill.
        Return dataset_.Tables(0)

    End Function

    ''' <summary>
    ''' Lists the company's rows with the names of the inserting and updating users. The inner query
    ''' is wrapped as derived table Q, so Where_ can filter on any Q column, including InsertedBy_N
    ''' and UpdatedBy_N. Where_ is appended verbatim after "WHERE (1=1)", so it must be empty or
    ''' start with AND.
    ''' </summary>
    Public Function Select_All( _
        ByVal IsActive_ As Enums.IsActive _
        , ByVal Where_ As String _
    ) As DataTable

        Dim dataset_ As New DataSet
        Dim dataAdapter_ As New SqlClient.SqlDataAdapter
        Dim cn = New SqlClient.SqlConnection(CnString)
        Dim cmd As New SqlClient.SqlCommand

        Try
            Dim _IsActive As String = ""
            ' Example: IsActive.Yes adds "and (A.IsActive=1)" after the company filter, and All
            ' adds nothing, so active and inactive rows both return.
            Select Case IsActive_
                Case Enums.IsActive.All
                    _IsActive = ""
                Case Enums.IsActive.Yes
                    _IsActive = "and (A.IsActive=1)"
                Case Enums.IsActive.No
                    _IsActive = "and (A.IsActive=0)"
            End Select
            Dim partCommand As String = ""
            partCommand = ""
            partCommand &= "SELECT A.*" & ControlChars.NewLine
            partCommand &= ",U1.RowName AS InsertedBy_N" & ControlChars.NewLine
            partCommand &= ",U2.RowName AS UpdatedBy_N" & ControlChars.NewLine
            partCommand &= "FROM SL_InvoiceIncreaseType A " & ControlChars.NewLine
            ' LEFT JOINs keep rows whose InsertedBy or UpdatedBy has no SC_UserInfo match; the _N
            ' column is then Null. A row never updated gets a Null UpdatedBy_N.
            partCommand &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & ControlChars.NewLine
            partCommand &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & ControlChars.NewLine
            partCommand &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & ControlChars.NewLine
            partCommand &= _IsActive & ControlChars.NewLine

            Dim FinalCommand As String = ""
            FinalCommand = ""
            ' READ UNCOMMITTED lets the query read rows from other transactions that are not yet
            ' committed.
            FinalCommand &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & ControlChars.NewLine
            FinalCommand &= "SELECT * FROM " & ControlChars.NewLine
            FinalCommand &= "(" & partCommand & ")Q" & ControlChars.NewLine
            FinalCommand &= "WHERE (1=1) " & ControlChars.NewLine

            FinalCommand &= Where_ & ControlChars.NewLine

            FinalCommand &= ControlChars.NewLine

            cn.Open()

            cmd.Connection = cn
            cmd.CommandTimeout = 2000
            cmd.CommandType = CommandType.Text
            cmd.CommandText = FinalCommand

            ' The company filter is the only parameter; anything in Where_ must be literal SQL.
            cmd.Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)


            dataAdapter_.SelectCommand = cmd
            dataAdapter_.Fill(dataset_)

        Catch ex As SqlException
            With Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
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
            cmd.Dispose()
            dataAdapter_.Dispose()
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try

        Return dataset_.Tables(0)

    End Function

    ''' <summary>
    ''' Returns True when no other row of the current company has the given name. The Farsi and
    ''' Arabic forms from Validating count as a match too. RowID_ excludes the row being edited; for
    ''' a new row pass an ID no row has. On any error it returns False, so a failed check reads as
    ''' "not unique".
    ''' </summary>
    Public Function IsUnique_RowName( _
        ByVal RowName_ As String _
        , ByVal RowID_ As Int64 _
    ) As Boolean

        Dim ReturnValue As Boolean = False

        Dim cn = New SqlClient.SqlConnection(CnString)
        Dim cmd As New SqlClient.SqlCommand

        Try

            Dim FinalCommand As String = ""
            FinalCommand = ""
            FinalCommand &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & ControlChars.NewLine

            '@GN_Company_ID,@RowName,@RowName_Farsi,@RowName_Arabic


            FinalCommand &= "SELECT COUNT(*) " & ControlChars.NewLine
            FinalCommand &= "FROM SL_InvoiceIncreaseType A" & ControlChars.NewLine
            FinalCommand &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & ControlChars.NewLine
            ' The three name tests are grouped in parentheses so the RowID exclusion applies to
            ' all of them.
            FinalCommand &= "AND ((A.RowName = @RowName)" & ControlChars.NewLine
            FinalCommand &= "OR (A.RowName = @RowName_Farsi)" & ControlChars.NewLine
            FinalCommand &= "OR (A.RowName = @RowName_Arabic))" & ControlChars.NewLine
            FinalCommand &= "AND (A.RowID <> @RowID)" & ControlChars.NewLine

            FinalCommand &= "" & ControlChars.NewLine

            cn.Open()

            cmd.Connection = cn
            cmd.CommandTimeout = 2000
            cmd.CommandType = CommandType.Text
            cmd.CommandText = FinalCommand

            With cmd
                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@RowName", RowName_)
                ' Three forms of one name are compared, so a name that differs only in these
                ' variants is still reported as taken.
                .Parameters.AddWithValue("@RowName_Farsi", Validating.GetFarsi(RowName_))
                .Parameters.AddWithValue("@RowName_Arabic", Validating.GetArabic(RowName_))
                .Parameters.AddWithValue("@RowID", RowID_)

                ' ExecuteScalar's count is read through GetNumericValue with default 0 and then
                ' converted. Example: count 0 gives True, count 1 gives False.
                If Convert.ToInt64(Validating.GetNumericValue(cmd.ExecuteScalar, 0D)) = 0 Then
                    ReturnValue = True
                Else
                    ReturnValue = False
                End If
            End With

        Catch ex As SqlException
            With Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "IsUnique_RowName"
            End With

        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "IsUnique_RowName"
            End With
        Finally
            cmd = Nothing
            ' The connection is closed here; the command is released only by setting it to
            ' Nothing.
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try

        Return ReturnValue

    End Function


#End Region

End Class
End Namespace
