Imports ERP_Common
Imports WelmeviaLibrary
Imports WelmeviaLibrary.WelmeviaSQL
Imports WelmeviaLibrary.WelmeviaValidation
Namespace General
''' <summary>
''' Data access for the GN_Company table. Insert_, Update_ and Delete_ run on the Connection and
''' Transaction that the caller supplies, so they can join a larger unit of work. Every read opens
''' and closes its own connection from ERP_Common.PublicVariables.CnString, so reads run outside
''' that transaction.
''' </summary>
Public Class GN_Company
    ''' <summary>
    ''' Prefix for the ErrRutine value written to the shared Err_ record, so a logged failure names
    ''' the method, e.g. "ERP_DatabaseLayer.General.GN_Company.Get_Fax".
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.General.GN_Company."

#Region "Class Members"
    ''' <summary>
    ''' Public so that callers and the SQL_Builder helpers use the same table name that the
    ''' hand-written queries below spell out literally.
    ''' </summary>
    Public Const TableName_ As String = "GN_Company"

    Public Const RowID As String = "RowID"
    Public Const RowName As String = "RowName"
    Public Const EconomicNumber As String = "EconomicNumber"
    Public Const NationalIdLegal As String = "NationalIdLegal"
    Public Const RegistrationNumber As String = "RegistrationNumber"
    Public Const Adrs As String = "Adrs"
    Public Const PostalCode As String = "PostalCode"
    Public Const Telephone As String = "Telephone"
    Public Const Fax As String = "Fax"
    Public Const IsActive As String = "IsActive"
    Public Const RowDesc As String = "RowDesc"
    Public Const UniqueIdentifierValue As String = "UniqueIdentifierValue"
#End Region

#Region "Class Properties"
    Private Transaction_ As SqlClient.SqlTransaction
    ''' <summary>
    ''' The insert, update and delete commands are enlisted in this transaction. It must belong to
    ''' the same connection as Connection, or execution fails.
    ''' </summary>
    Public Property Transaction() As SqlClient.SqlTransaction
        Get
            Return Transaction_
        End Get
        Set(ByVal Value As SqlClient.SqlTransaction)
            Transaction_ = Value
        End Set
    End Property

    Private Connection_ As SqlClient.SqlConnection
    ''' <summary>
    ''' Insert_, Update_ and Delete_ use this connection as given and never open or close it, so the
    ''' caller must have it open before calling them.
    ''' </summary>
    Public Property Connection() As SqlClient.SqlConnection
        Get
            Return Connection_
        End Get
        Set(ByVal Value As SqlClient.SqlConnection)
            Connection_ = Value
        End Set
    End Property
#End Region

#Region "Constructor"
    ''' <summary>
    ''' Use this overload before writing. The caller keeps ownership of both objects and is
    ''' responsible for committing, rolling back and closing.
    ''' </summary>
    Public Sub New(ByVal _Transaction As SqlClient.SqlTransaction, ByVal _Connection As SqlClient.SqlConnection)
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub

    ''' <summary>
    ''' Leaves Transaction and Connection as Nothing. This is enough for the Select and Get methods,
    ''' which open their own connections, but the properties must be set before any write.
    ''' </summary>
    Public Sub New()
    End Sub
#End Region

#Region "Insert & Update & Delete"
    ''' <summary>
    ''' Adds one company row and returns True only if the database reports at least one affected
    ''' row. IsActive is not sent, so its value comes from whatever the table itself supplies. A
    ''' SqlException is reported through Msg and gives False. Any other exception propagates to the
    ''' caller.
    ''' </summary>
    Public Function Insert_(ByVal RowName_ As String, ByVal EconomicNumber_ As String, ByVal NationalIdLegal_ As String, ByVal RegistrationNumber_ As String, ByVal Adrs_ As String, ByVal PostalCode_ As String, ByVal Telephone_ As String, ByVal Fax_ As String, ByVal RowDesc_ As String, ByVal UniqueIdentifierValue_ As String) As Boolean
        Dim Result_ As Boolean = False

        Dim Cm As New SqlClient.SqlCommand
        Try

            ' Names and values are two parallel arrays. Index i in ColumnsName_ must describe
            ' index i in ColumnsValue_, so an entry added to one array must be added at the same
            ' position in the other.
            Dim ColumnsName_(9) As Object
            ColumnsName_(0) = RowName
            ColumnsName_(1) = RowDesc
            ColumnsName_(2) = EconomicNumber
            ColumnsName_(3) = NationalIdLegal
            ColumnsName_(4) = RegistrationNumber
            ColumnsName_(5) = Adrs
            ColumnsName_(6) = PostalCode
            ColumnsName_(7) = Telephone
            ColumnsName_(8) = Fax
            ColumnsName_(9) = UniqueIdentifierValue


            ' The arguments arrive in a different order from the column array above, so each value
            ' is placed by its column index, not by argument position. For example, RowDesc_ is
            ' the ninth argument but goes to index 1.
            Dim ColumnsValue_(9) As Object
            ColumnsValue_(0) = RowName_
            ColumnsValue_(1) = RowDesc_
            ColumnsValue_(2) = EconomicNumber_
            ColumnsValue_(3) = NationalIdLegal_
            ColumnsValue_(4) = RegistrationNumber_
            ColumnsValue_(5) = Adrs_
            ColumnsValue_(6) = PostalCode_
            ColumnsValue_(7) = Telephone_
            ColumnsValue_(8) = Fax_
            ColumnsValue_(9) = UniqueIdentifierValue_

            ' The command returned by the builder replaces the one created above, so only this
            ' returned command is disposed in Finally.
            Cm = SQL_Builder.Build_Insert_Command(TableName_, ColumnsName_, ColumnsValue_)
            ' Connection and Transaction are attached after building. With the parameterless
            ' constructor both are still Nothing here, and execution then fails.
            Cm.Connection = Connection_
            Cm.Transaction = Transaction_

            ' ExecuteNonQuery returns the affected row count, so a statement that runs but touches
            ' no rows still yields False.
            If Cm.ExecuteNonQuery > 0 Then
                Result_ = True
            End If

        Catch SqEx As SqlClient.SqlException
            ' The exception is not rethrown. The caller sees only the False result, after Msg has
            ' shown the translated message.
            Msg.ErrSql(Msg.GetFarsiException(SqEx))
        Finally
            ' Runs on success and on failure alike. The connection is left open because it belongs
            ' to the caller.
            Cm.Dispose()
        End Try

        Return Result_
    End Function

    ''' <summary>
    ''' Overwrites the editable columns of the row whose RowID equals RowID_. UniqueIdentifierValue
    ''' is not in the arrays, so it keeps the value it had when the row was inserted. If no row has
    ''' that RowID, zero rows change and the result is False.
    ''' </summary>
    Public Function Update_(ByVal RowID_ As Long, ByVal RowName_ As String, ByVal EconomicNumber_ As String, ByVal NationalIdLegal_ As String, ByVal RegistrationNumber_ As String, ByVal Adrs_ As String, ByVal PostalCode_ As String, ByVal Telephone_ As String, ByVal Fax_ As String, ByVal RowDesc_ As String, ByVal IsActive_ As Boolean) As Boolean
        Dim Result_ As Boolean = False

        Dim Cm As New SqlClient.SqlCommand
        Try

            ' The column order here differs from Insert_: IsActive sits at index 2. The value
            ' array below must follow this same order.
            Dim ColumnsName_(9) As Object
            ColumnsName_(0) = RowName
            ColumnsName_(1) = RowDesc
            ColumnsName_(2) = IsActive
            ColumnsName_(3) = EconomicNumber
            ColumnsName_(4) = NationalIdLegal
            ColumnsName_(5) = RegistrationNumber
            ColumnsName_(6) = Adrs
            ColumnsName_(7) = PostalCode
            ColumnsName_(8) = Telephone
            ColumnsName_(9) = Fax

            Dim ColumnsValue_(9) As Object
            ColumnsValue_(0) = RowName_
            ColumnsValue_(1) = RowDesc_
            ColumnsValue_(2) = IsActive_
            ColumnsValue_(3) = EconomicNumber_
            ColumnsValue_(4) = NationalIdLegal_
            ColumnsValue_(5) = RegistrationNumber_
            ColumnsValue_(6) = Adrs_
            ColumnsValue_(7) = PostalCode_
            ColumnsValue_(8) = Telephone_
            ColumnsValue_(9) = Fax_

            ' The WHERE text refers to @RowID by name. The builder output is assumed to lack that
            ' parameter, which is why it is added separately after the call. With RowID = "RowID",
            ' the condition becomes "(RowID = @RowID)".
            Cm = SQL_Builder.Build_Update_Command(TableName_, ColumnsName_, ColumnsValue_, "(" + RowID + " = @" + RowID + ")")
            Cm.Connection = Connection_
            Cm.Transaction = Transaction_
            ' The parameter name must match the placeholder in the condition exactly. The trailing
            ' "" adds nothing and gives "@RowID".
            Cm.Parameters.AddWithValue("@" + RowID + "", RowID_)

            ' A True result means at least one row matched RowID_. A False result covers both "no
            ' such row" and an SQL error caught below.
            If Cm.ExecuteNonQuery > 0 Then
                Result_ = True
            End If

        Catch SqEx As SqlClient.SqlException
            Msg.ErrSql(Msg.GetFarsiException(SqEx))
        Finally
            Cm.Dispose()
        End Try

        Return Result_
    End Function

    ''' <summary>
    ''' Removes the row with the given RowID inside the caller's transaction. A RowID that matches
    ''' nothing returns False, not an error.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Long) As Boolean
        Dim Result_ As Boolean = False

        Dim Cm As New SqlClient.SqlCommand
        Try

            Dim ColumnsName_(0) As Object
            ColumnsName_(0) = RowID

            Dim ColumnsValue_(0) As Object
            ColumnsValue_(0) = RowID_

            ' The single-entry name and value arrays act as the match condition, RowID = RowID_,
            ' rather than as columns to write.
            Cm = SQL_Builder.Build_Delete_Command(TableName_, ColumnsName_, ColumnsValue_)
            Cm.Connection = Connection_
            Cm.Transaction = Transaction_

            ' If a delete is blocked by a reference from another table, it raises a SqlException,
            ' which is reported and returns False.
            If Cm.ExecuteNonQuery > 0 Then
                Result_ = True
            End If

        Catch SqEx As SqlClient.SqlException
            Msg.ErrSql(Msg.GetFarsiException(SqEx))
        Finally
            Cm.Dispose()
        End Try

        Return Result_
    End Function
#End Region

#Region "Select"
    ''' <summary>
    ''' Returns all company rows, filtered by activity state and an extra condition, ordered by
    ''' RowID. Where_ is pasted as raw SQL after "WHERE (1=1)", so it must be empty or start with
    ''' its own connector, e.g. "and (Q.RowName like N'A%')". Unlike the other reads, errors are
    ''' recorded in Err_ and rethrown.
    ''' </summary>
    Public Function Select_All(ByVal IsActive_ As Enums.IsActive, ByVal Where_ As String) As DataTable
        Dim Ds As New DataSet
        Dim Da As New SqlClient.SqlDataAdapter
        Dim Cn As New SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim Cm As New SqlClient.SqlCommand
        Try

            ' All leaves the activity filter empty. Yes and No add a clause that starts with
            ' "and", so it can follow the fixed "WHERE (1=1)". Any other enum value also leaves
            ' the filter empty.
            Dim Active_ As String = ""
            Select Case IsActive_
                Case Enums.IsActive.All
                    Active_ = ""
                Case Enums.IsActive.Yes
                    Active_ = "and (A.IsActive=1)"
                Case Enums.IsActive.No
                    Active_ = "and (A.IsActive=0)"
            End Select

            Dim CmdTxt As String = ""
            CmdTxt = ""
            ' The inner query selects every column of A. With IsActive Yes it reads: SELECT A.*
            ' FROM GN_Company A WHERE (1=1) and (A.IsActive=1).
            CmdTxt += "SELECT A.*" + ControlChars.NewLine
            CmdTxt += "FROM GN_Company A " + ControlChars.NewLine
            CmdTxt += "WHERE (1=1)" + ControlChars.NewLine
            CmdTxt += Active_ + ControlChars.NewLine
            CmdTxt += "" + ControlChars.NewLine
            Dim CmdTxt_All As String = ""
            ' READ UNCOMMITTED lets this read proceed without waiting on rows locked by writers.
            ' The rows returned may include changes that are not yet committed.
            CmdTxt_All += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " + ControlChars.NewLine
            CmdTxt_All += "SELECT * FROM " + ControlChars.NewLine
            ' Wrapping the inner query as the derived table Q lets Where_ and the ORDER BY refer
            ' to its output columns by plain name or through Q.
            CmdTxt_All += "(" + CmdTxt + ")Q" + ControlChars.NewLine
            CmdTxt_All += "WHERE (1=1) " + ControlChars.NewLine
            ' The caller's text goes in unchanged, with no parameters. An empty Where_ leaves only
            ' "WHERE (1=1)", which returns every row that passes the activity filter.
            CmdTxt_All += Where_ + ControlChars.NewLine
            CmdTxt_All += "ORDER BY RowID ASC" + ControlChars.NewLine
            CmdTxt_All += "" + ControlChars.NewLine

            ' The connection is opened before the adapter fills. The adapter then leaves it open,
            ' and Finally closes it.
            Cn.Open()

            Cm.Connection = Cn
            Cm.CommandType = CommandType.Text
            Cm.CommandText = CmdTxt_All

            Da.SelectCommand = Cm
            Da.Fill(Ds)
        Catch SqEx As SqlClient.SqlException
            ' SQL errors record the server message and a combined "number/ErrorCode" value in the
            ' shared Err_ object before rethrowing, so callers can read both.
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = SqEx.Message
                .ErrNumber = Err.Number & "/" & SqEx.ErrorCode
                .ErrRutine = ClassFullName_ + "Select_All"
            End With
            ' Throw keeps the original exception and stack. Finally still disposes the command and
            ' adapter and closes the connection before the exception leaves.
            Throw
        Catch Ex As Exception
            ' Non-SQL failures take their description and number from the VB Err object instead of
            ' from Ex.
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ + "Select_All"
            End With
            Throw
        Finally
            Cm.Dispose()
            Da.Dispose()
            ' The connection is closed only if Open succeeded, so a failure during Open does not
            ' cause a second error here.
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try

        ' Reached only when no exception was thrown. The batch has a SET statement and a single
        ' SELECT, so the filled DataSet holds one result table.
        Return Ds.Tables(0)
    End Function

    ''' <summary>
    ''' An alternative to Select_All. It hands the condition to SQL_Builder.Build_SelectAll_Command
    ''' instead of writing the SQL itself. It reports SQL errors through Msg instead of rethrowing,
    ''' and then returns an empty table.
    ''' </summary>
    Public Function ____Select_All(ByVal IsActive_ As Enums.IsActive, ByVal Where_ As String) As DataTable
        Dim Ds As New DataSet
        Dim Da As New SqlClient.SqlDataAdapter
        Dim Cn As New SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim Cm As New SqlClient.SqlCommand
        Try

            ' The activity condition is a complete parenthesised predicate with no leading "and".
            ' (1=1) covers All and any other value.
            Dim Active_ As String = "(1=1)"
            Select Case IsActive_
                Case Enums.IsActive.All
                    Active_ = "(1=1)"
                Case Enums.IsActive.Yes
                    Active_ = "(IsActive=1)"
                Case Enums.IsActive.No
                    Active_ = "(IsActive=0)"
            End Select

            ' Where_ is appended with no separator. For example, Yes with Where_ " and (RowName =
            ' N'x')" gives "(IsActive=1) and (RowName = N'x')", so Where_ must begin with a
            ' connector.
            Active_ = Active_ + Where_ + ControlChars.NewLine
            Active_ = Active_ + "" + ControlChars.NewLine

            Cn.Open()
            ' The finished predicate is passed as the filter text for the table. The order of any
            ' rows returned depends on what the builder produces.
            Cm = SQL_Builder.Build_SelectAll_Command(TableName_, Active_)
            Cm.Connection = Cn

            Da.SelectCommand = Cm
            Da.Fill(Ds)
        Catch SqEx As SqlClient.SqlException
            ' After a reported SQL error, Ds has no tables, which the check below handles.
            Msg.ErrSql(Msg.GetFarsiException(SqEx))
        Finally
            Cm.Dispose()
            Da.Dispose()
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try

        ' Returns an empty DataTable with no columns when the fill failed, rather than raising an
        ' index error.
        If Ds.Tables.Count = 0 Then Return New DataTable
        Return Ds.Tables(0)
    End Function

    ''' <summary>
    ''' Fetches the row with the given RowID as a DataTable with zero or one rows. After an SQL
    ''' error, the result is an empty table with no columns.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable
        Dim Ds As New DataSet
        Dim Da As New SqlClient.SqlDataAdapter
        Dim Cn As New SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim Cm As New SqlClient.SqlCommand
        Try
            Cn.Open()
            ' Me.RowID is the column-name constant, not an ID value. The condition text is "RowID
            ' = @RowID", and the real number is bound below.
            Cm = SQL_Builder.Build_SelectAll_Command(TableName_, Me.RowID + " = @" + Me.RowID)
            Cm.Connection = Cn
            ' The parameter is added after the builder call because the condition text uses @RowID
            ' as a placeholder that the builder does not fill.
            Cm.Parameters.AddWithValue("@" + Me.RowID + "", RowID_)

            Da.SelectCommand = Cm
            Da.Fill(Ds)
        Catch SqEx As SqlClient.SqlException
            Msg.ErrSql(Msg.GetFarsiException(SqEx))
        Finally
            Cm.Dispose()
            Da.Dispose()
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try

        ' A missing RowID still yields one table with no rows. A table-less DataSet occurs only
        ' after an error.
        If Ds.Tables.Count = 0 Then Return New DataTable
        Return Ds.Tables(0)
    End Function

    ''' <summary>
    ''' Returns the RowName of one company. The result is "" when no row matches, and also on any
    ''' exception, because errors are only recorded in Err_ and never rethrown.
    ''' </summary>
    Public Function Get_RowName(ByVal RowID_ As Long) As String
        Dim Result_ As String = ""

        Dim Cn As New SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim Cm As New SqlClient.SqlCommand
        Try

            Dim CmdTxt As String = ""

            CmdTxt = ""
            ' This is the same dirty-read setting that Select_All uses, so the lookup does not
            ' wait on open write transactions.
            CmdTxt += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " + ControlChars.NewLine
            CmdTxt += "SELECT A.RowName " + ControlChars.NewLine
            CmdTxt += "FROM GN_Company A" + ControlChars.NewLine
            ' The table alias A and the literal "@RowID" match the parameter added below. The
            ' RowID constant is not used here, so the text must be edited by hand if the column is
            ' renamed.
            CmdTxt += "WHERE (A.RowID = @RowID)" + ControlChars.NewLine
            CmdTxt += "" + ControlChars.NewLine

            Cn.Open()

            Cm.Connection = Cn
            ' CommandTimeout is in seconds, so this allows a very long wait before a timeout
            ' exception is recorded and "" is returned.
            Cm.CommandTimeout = 2000
            Cm.CommandType = CommandType.Text
            Cm.CommandText = CmdTxt

            ' AddWithValue infers a bigint parameter from the Long argument.
            Cm.Parameters.AddWithValue("@RowID", RowID_)

            ' ExecuteScalar gives Nothing when no row matches and DBNull when the column is null.
            ' Both are passed through Validating.GetStringValue with "" as the fallback.
            Result_ = Validating.GetStringValue(Cm.ExecuteScalar, "")
        Catch SqEx As SqlClient.SqlException
            ' The SQL error is recorded in Err_ but not rethrown, so the caller gets "" and must
            ' check Err_ to tell a failure apart from an empty value.
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = SqEx.Message
                .ErrNumber = Err.Number & "/" & SqEx.ErrorCode
                .ErrRutine = ClassFullName_ + "Get_RowName"
            End With
        Catch Ex As Exception
            ' This catch also covers failures outside SQL, such as an invalid connection string,
            ' recording the VB Err description and number.
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ + "Get_RowName"
            End With
        Finally
            ' The command is released by dropping the reference rather than by Dispose. The
            ' connection is closed only if it was opened.
            Cm = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try

        Return Result_
    End Function

    ''' <summary>
    ''' Returns the EconomicNumber column for one RowID. It follows the same pattern as Get_RowName:
    ''' "" for a missing row, null value or any exception, with errors recorded in Err_ under this
    ''' method's name.
    ''' </summary>
    Public Function Get_EconomicNumber(ByVal RowID_ As Long) As String
        Dim Result_ As String = ""

        Dim Cn As New SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim Cm As New SqlClient.SqlCommand
        Try

            Dim CmdTxt As String = ""

            CmdTxt = ""
            CmdTxt += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " + ControlChars.NewLine
            CmdTxt += "SELECT A.EconomicNumber " + ControlChars.NewLine
            CmdTxt += "FROM GN_Company A" + ControlChars.NewLine
            CmdTxt += "WHERE (A.RowID = @RowID)" + ControlChars.NewLine
            CmdTxt += "" + ControlChars.NewLine

            Cn.Open()

            Cm.Connection = Cn
            Cm.CommandTimeout = 2000
            Cm.CommandType = CommandType.Text
            Cm.CommandText = CmdTxt

            Cm.Parameters.AddWithValue("@RowID", RowID_)

            ' The result is converted to text, so a numeric column value would be returned as its
            ' string form.
            Result_ = Validating.GetStringValue(Cm.ExecuteScalar, "")
        Catch SqEx As SqlClient.SqlException
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = SqEx.Message
                .ErrNumber = Err.Number & "/" & SqEx.ErrorCode
                .ErrRutine = ClassFullName_ + "Get_EconomicNumber"
            End With
        Catch Ex As Exception
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ + "Get_EconomicNumber"
            End With
        Finally
            Cm = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try

        Return Result_
    End Function

    ''' <summary>
    ''' Returns NationalIdLegal for the given RowID. As in the other single-column getters, every
    ''' failure collapses to "" and leaves details only in Err_.
    ''' </summary>
    Public Function Get_NationalIdLegal(ByVal RowID_ As Long) As String
        Dim Result_ As String = ""

        Dim Cn As New SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim Cm As New SqlClient.SqlCommand
        Try

            Dim CmdTxt As String = ""

            CmdTxt = ""
            CmdTxt += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " + ControlChars.NewLine
            CmdTxt += "SELECT A.NationalIdLegal " + ControlChars.NewLine
            CmdTxt += "FROM GN_Company A" + ControlChars.NewLine
            CmdTxt += "WHERE (A.RowID = @RowID)" + ControlChars.NewLine
            CmdTxt += "" + ControlChars.NewLine

            Cn.Open()

            Cm.Connection = Cn
            Cm.CommandTimeout = 2000
            Cm.CommandType = CommandType.Text
            Cm.CommandText = CmdTxt

            Cm.Parameters.AddWithValue("@RowID", RowID_)

            Result_ = Validating.GetStringValue(Cm.ExecuteScalar, "")
        Catch SqEx As SqlClient.SqlException
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = SqEx.Message
                .ErrNumber = Err.Number & "/" & SqEx.ErrorCode
                .ErrRutine = ClassFullName_ + "Get_NationalIdLegal"
            End With
        Catch Ex As Exception
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ + "Get_NationalIdLegal"
            End With
        Finally
            Cm = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try

        Return Result_
    End Function

    ''' <summary>
    ''' Returns RegistrationNumber for the given RowID. A caller cannot tell "no such company" from
    ''' "column empty", because both give "".
    ''' </summary>
    Public Function Get_RegistrationNumber(ByVal RowID_ As Long) As String
        Dim Result_ As String = ""

        Dim Cn As New SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim Cm As New SqlClient.SqlCommand
        Try

            Dim CmdTxt As String = ""

            CmdTxt = ""
            CmdTxt += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " + ControlChars.NewLine
            CmdTxt += "SELECT A.RegistrationNumber " + ControlChars.NewLine
            CmdTxt += "FROM GN_Company A" + ControlChars.NewLine
            CmdTxt += "WHERE (A.RowID = @RowID)" + ControlChars.NewLine
            CmdTxt += "" + ControlChars.NewLine

            Cn.Open()

            Cm.Connection = Cn
            Cm.CommandTimeout = 2000
            Cm.CommandType = CommandType.Text
            Cm.CommandText = CmdTxt

            Cm.Parameters.AddWithValue("@RowID", RowID_)

            Result_ = Validating.GetStringValue(Cm.ExecuteScalar, "")
        Catch SqEx As SqlClient.SqlException
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = SqEx.Message
                .ErrNumber = Err.Number & "/" & SqEx.ErrorCode
                .ErrRutine = ClassFullName_ + "Get_RegistrationNumber"
            End With
        Catch Ex As Exception
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ + "Get_RegistrationNumber"
            End With
        Finally
            Cm = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try

        Return Result_
    End Function

    ''' <summary>
    ''' Returns the Adrs column. The query, timeout and error handling are identical to the other
    ''' getters, so a change to one of them normally belongs in all of them.
    ''' </summary>
    Public Function Get_Adrs(ByVal RowID_ As Long) As String
        Dim Result_ As String = ""

        Dim Cn As New SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim Cm As New SqlClient.SqlCommand
        Try

            Dim CmdTxt As String = ""

            CmdTxt = ""
            CmdTxt += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " + ControlChars.NewLine
            CmdTxt += "SELECT A.Adrs " + ControlChars.NewLine
            CmdTxt += "FROM GN_Company A" + ControlChars.NewLine
            CmdTxt += "WHERE (A.RowID = @RowID)" + ControlChars.NewLine
            CmdTxt += "" + ControlChars.NewLine

            Cn.Open()

            Cm.Connection = Cn
            Cm.CommandTimeout = 2000
            Cm.CommandType = CommandType.Text
            Cm.CommandText = CmdTxt

            Cm.Parameters.AddWithValue("@RowID", RowID_)

            Result_ = Validating.GetStringValue(Cm.ExecuteScalar, "")
        Catch SqEx As SqlClient.SqlException
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = SqEx.Message
                .ErrNumber = Err.Number & "/" & SqEx.ErrorCode
                .ErrRutine = ClassFullName_ + "Get_Adrs"
            End With
        Catch Ex As Exception
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ + "Get_Adrs"
            End With
        Finally
            Cm = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try

        Return Result_
    End Function

    ''' <summary>
    ''' Returns PostalCode for one company. The value comes back as text in any case.
    ''' </summary>
    Public Function Get_PostalCode(ByVal RowID_ As Long) As String
        Dim Result_ As String = ""

        Dim Cn As New SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim Cm As New SqlClient.SqlCommand
        Try

            Dim CmdTxt As String = ""

            CmdTxt = ""
            CmdTxt += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " + ControlChars.NewLine
            CmdTxt += "SELECT A.PostalCode " + ControlChars.NewLine
            CmdTxt += "FROM GN_Company A" + ControlChars.NewLine
            CmdTxt += "WHERE (A.RowID = @RowID)" + ControlChars.NewLine
            CmdTxt += "" + ControlChars.NewLine

            Cn.Open()

            Cm.Connection = Cn
            Cm.CommandTimeout = 2000
            Cm.CommandType = CommandType.Text
            Cm.CommandText = CmdTxt

            Cm.Parameters.AddWithValue("@RowID", RowID_)

            Result_ = Validating.GetStringValue(Cm.ExecuteScalar, "")
        Catch SqEx As SqlClient.SqlException
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = SqEx.Message
                .ErrNumber = Err.Number & "/" & SqEx.ErrorCode
                .ErrRutine = ClassFullName_ + "Get_PostalCode"
            End With
        Catch Ex As Exception
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ + "Get_PostalCode"
            End With
        Finally
            Cm = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try

        Return Result_
    End Function

    ''' <summary>
    ''' Returns Telephone. Each call opens its own connection, so fetching several fields one by one
    ''' costs one round trip per field. Select_By_RowID returns them all in one row.
    ''' </summary>
    Public Function Get_Telephone(ByVal RowID_ As Long) As String
        Dim Result_ As String = ""

        Dim Cn As New SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim Cm As New SqlClient.SqlCommand
        Try

            Dim CmdTxt As String = ""

            CmdTxt = ""
            CmdTxt += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " + ControlChars.NewLine
            CmdTxt += "SELECT A.Telephone " + ControlChars.NewLine
            CmdTxt += "FROM GN_Company A" + ControlChars.NewLine
            CmdTxt += "WHERE (A.RowID = @RowID)" + ControlChars.NewLine
            CmdTxt += "" + ControlChars.NewLine

            Cn.Open()

            Cm.Connection = Cn
            Cm.CommandTimeout = 2000
            Cm.CommandType = CommandType.Text
            Cm.CommandText = CmdTxt

            Cm.Parameters.AddWithValue("@RowID", RowID_)

            Result_ = Validating.GetStringValue(Cm.ExecuteScalar, "")
        Catch SqEx As SqlClient.SqlException
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = SqEx.Message
                .ErrNumber = Err.Number & "/" & SqEx.ErrorCode
                .ErrRutine = ClassFullName_ + "Get_Telephone"
            End With
        Catch Ex As Exception
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ + "Get_Telephone"
            End With
        Finally
            Cm = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try

        Return Result_
    End Function

    ''' <summary>
    ''' Returns Fax for the given RowID, or "" when there is no row, no value or an error.
    ''' </summary>
    Public Function Get_Fax(ByVal RowID_ As Long) As String
        Dim Result_ As String = ""

        Dim Cn As New SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim Cm As New SqlClient.SqlCommand
        Try

            Dim CmdTxt As String = ""

            CmdTxt = ""
            CmdTxt += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " + ControlChars.NewLine
            CmdTxt += "SELECT A.Fax " + ControlChars.NewLine
            CmdTxt += "FROM GN_Company A" + ControlChars.NewLine
            CmdTxt += "WHERE (A.RowID = @RowID)" + ControlChars.NewLine
            CmdTxt += "" + ControlChars.NewLine

            Cn.Open()

            Cm.Connection = Cn
            Cm.CommandTimeout = 2000
            Cm.CommandType = CommandType.Text
            Cm.CommandText = CmdTxt

            Cm.Parameters.AddWithValue("@RowID", RowID_)

            Result_ = Validating.GetStringValue(Cm.ExecuteScalar, "")
        Catch SqEx As SqlClient.SqlException
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = SqEx.Message
                .ErrNumber = Err.Number & "/" & SqEx.ErrorCode
                .ErrRutine = ClassFullName_ + "Get_Fax"
            End With
        Catch Ex As Exception
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ + "Get_Fax"
            End With
        Finally
            Cm = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try

        Return Result_
    End Function

    ''' <summary>
    ''' Returns RowDesc, the column that Insert_ and Update_ fill from their RowDesc_ argument.
    ''' </summary>
    Public Function Get_RowDesc(ByVal RowID_ As Long) As String
        Dim Result_ As String = ""

        Dim Cn As New SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim Cm As New SqlClient.SqlCommand
        Try

            Dim CmdTxt As String = ""

            CmdTxt = ""
            CmdTxt += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " + ControlChars.NewLine
            CmdTxt += "SELECT A.RowDesc " + ControlChars.NewLine
            CmdTxt += "FROM GN_Company A" + ControlChars.NewLine
            CmdTxt += "WHERE (A.RowID = @RowID)" + ControlChars.NewLine
            CmdTxt += "" + ControlChars.NewLine

            Cn.Open()

            Cm.Connection = Cn
            Cm.CommandTimeout = 2000
            Cm.CommandType = CommandType.Text
            Cm.CommandText = CmdTxt

            Cm.Parameters.AddWithValue("@RowID", RowID_)

            Result_ = Validating.GetStringValue(Cm.ExecuteScalar, "")
        Catch SqEx As SqlClient.SqlException
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = SqEx.Message
                .ErrNumber = Err.Number & "/" & SqEx.ErrorCode
                .ErrRutine = ClassFullName_ + "Get_RowDesc"
            End With
        Catch Ex As Exception
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ + "Get_RowDesc"
            End With
        Finally
            Cm = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try

        Return Result_
    End Function

    ''' <summary>
    ''' Returns True when no other company already uses the name, in its given, Farsi-converted or
    ''' Arabic-converted form. The row being edited is excluded through RowID_. A SqlException is
    ''' reported through Msg and yields False.
    ''' </summary>
    Public Function IsUnique_RowName(ByVal RowName_ As String, ByVal RowID_ As Long) As Boolean
        Dim Result_ As Boolean = False

        Dim Cn As New SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim Cm As New SqlClient.SqlCommand
        Try

            Dim CmdTxt As String = ""

            CmdTxt = ""
            CmdTxt += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " + ControlChars.NewLine
            CmdTxt += "SELECT COUNT(*) " + ControlChars.NewLine
            CmdTxt += "FROM GN_Company A" + ControlChars.NewLine
            ' This excludes the caller's own row. For example, if "X" is stored at RowID 5, then
            ' ("X", 5) counts 0 and returns True, while ("X", 7) counts 1 and returns False. A
            ' RowID_ that matches no row checks the name against every row.
            CmdTxt += "WHERE (A.RowID <> @RowID)" + ControlChars.NewLine
            ' The three alternatives are grouped in parentheses so that the RowID exclusion
            ' applies to all of them, not only to the first.
            CmdTxt += "AND ((A.RowName = @RowName)" + ControlChars.NewLine
            CmdTxt += "OR (A.RowName = @RowName_Farsi)" + ControlChars.NewLine
            CmdTxt += "OR (A.RowName = @RowName_Arabic))" + ControlChars.NewLine
            CmdTxt += "" + ControlChars.NewLine

            Cn.Open()

            Cm.Connection = Cn
            Cm.CommandType = CommandType.Text
            Cm.CommandText = CmdTxt

            With Cm
                .Parameters.AddWithValue("@RowName", RowName_)
                ' The name is compared in its Farsi and Arabic variants, as produced by
                ' Validating.GetFarsi and Validating.GetArabic. The intent is that a spelling
                ' differing only in those forms counts as a duplicate.
                .Parameters.AddWithValue("@RowName_Farsi", Validating.GetFarsi(RowName_))
                .Parameters.AddWithValue("@RowName_Arabic", Validating.GetArabic(RowName_))
                ' Parameter names here are literal and must match the placeholders in CmdTxt
                ' exactly.
                .Parameters.AddWithValue("@RowID", RowID_)
            End With

            ' COUNT(*) always returns one row, so the scalar is a number. It goes through
            ' GetNumericValue with a fallback of 0 and is then converted to Int64. Only a count of
            ' exactly zero means the name is unique.
            If Convert.ToInt64(Validating.GetNumericValue(Cm.ExecuteScalar, 0D)) = 0 Then
                Result_ = True
            Else
                Result_ = False
            End If
        Catch SqEx As SqlClient.SqlException
            ' Result_ is still False at this point, so a database error is treated as "not
            ' unique". This blocks the save instead of allowing a possible duplicate.
            Msg.ErrSql(Msg.GetFarsiException(SqEx))
        Finally
            Cm = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try

        ' Callers should run this check before Insert_ or Update_. Neither write method checks
        ' name uniqueness itself.
        Return Result_
    End Function

#End Region

End Class
End Namespace
