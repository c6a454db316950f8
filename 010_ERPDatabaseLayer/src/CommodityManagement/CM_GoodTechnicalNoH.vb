Imports ERP_Common.PublicVariables
Imports WelmeviaLibrary
Imports WelmeviaLibrary.WelmeviaSQL
Imports WelmeviaLibrary.WelmeviaValidation

Namespace CommodityManagement
    ''' <summary>
    ''' Data-access class for the CM_GoodTechnicalNoH table, which holds technical numbers for a
    ''' good. Insert_, Update_ and Delete_ run on the Connection and Transaction supplied by the
    ''' caller. The Select and lookup methods each open and close their own connection from
    ''' CnString. No method throws: failures are written to Err_, and the method returns its default
    ''' result.
    ''' </summary>
    Public Class CM_GoodTechnicalNoH

#Region "CONSTANTS & VARIABLES"

        ''' <summary>
        ''' Prefix for ErrRutine, so a logged error names this class followed by the method.
        ''' </summary>
        Const ClassFullName_ As String = "ERP_DatabaseLayer.CommodityManagement.CM_GoodTechnicalNoH."

        ''' <summary>
        ''' Table and column names are exposed as constants so callers can read DataTable columns
        ''' without literal strings.
        ''' </summary>
        Public Const TableName_ As String = "CM_GoodTechnicalNoH"
        Public Const RowID As String = "RowID"
        Public Const GN_Company_ID As String = "GN_Company_ID"
        Public Const CM_Good_ID As String = "CM_Good_ID"
        Public Const TechnicalNo As String = "TechnicalNo"
        Public Const RowDesc As String = "RowDesc"

        Public Const UniqueIdentifierValue As String = "UniqueIdentifierValue"

        ''' <summary>
        ''' Shared by Insert_, Update_ and Delete_ only; the Select methods ignore these fields and
        ''' use their own connection.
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

#End Region

        ''' <summary>
        ''' Use this constructor before writing, so the write commands join the caller's open
        ''' connection and transaction; commit and rollback stay with the caller.
        ''' </summary>
        Public Sub New(ByVal _Transaction As SqlClient.SqlTransaction, ByVal _Connection As SqlClient.SqlConnection)
            Me.Transaction_ = _Transaction
            Me.Connection_ = _Connection
        End Sub

        ''' <summary>
        ''' Leaves Connection_ and Transaction_ as Nothing, which is enough for the Select methods.
        ''' A write command run with no connection fails in ADO.NET, and that failure ends in the
        ''' generic Catch, giving False.
        ''' </summary>
        Public Sub New()
        End Sub

#Region "Methods"

        ''' <summary>
        ''' Returns True only after ExecuteNonQuery completes; any exception leaves False and fills
        ''' Err_.
        ''' </summary>
        Public Function Insert_(ByVal CM_Good_ID_ As Long, ByVal TechnicalNo_ As String, ByVal RowDesc_ As String, ByVal UniqueIdentifierValue_ As String) As Boolean
            Dim _Return As Boolean = False
            Dim _Command As New SqlClient.SqlCommand

            Try
                ' The company comes from CurrentCompanyInfo_ rather than a parameter, so every
                ' inserted row belongs to the current company.
                Dim GN_Company_ID_ As Integer = CInt(CurrentCompanyInfo_.RowID)
                ' Names and values are paired by position, so both arrays must keep the same order
                ' and length (five here).
                Dim FieldsName_() As Object = {GN_Company_ID, CM_Good_ID, TechnicalNo, RowDesc, UniqueIdentifierValue}
                Dim FieldsValue_() As Object = {GN_Company_ID_, CM_Good_ID_, TechnicalNo_, RowDesc_, UniqueIdentifierValue_}
                _Command = SQL_Builder.Build_Insert_Command(TableName_, FieldsName_, FieldsValue_)

                ' The timeout is 300 seconds, so a write blocked by locks can wait up to five
                ' minutes before it fails.
                _Command.Connection = Connection_ : _Command.Transaction = Transaction_ : _Command.CommandTimeout = 300
                _Command.ExecuteNonQuery()
                _Return = True

            Catch Ex As SqlClient.SqlException
                ' SQL errors record both the VB error number and the provider's ErrorCode, joined
                ' with a slash.
                With Err_
                    .ErrDesc = Ex.Message
                    .ErrNumber = Err.Number & "/" & Ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Insert_"
                End With
            Catch
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Insert_"
                End With
            Finally
                ' Runs on success and on failure; if the builder threw, this disposes the command
                ' created at declaration.
                _Command.Dispose()
            End Try

            Return _Return
        End Function

        ''' <summary>
        ''' Only TechnicalNo and RowDesc change; the company, good and UniqueIdentifierValue of the
        ''' row stay as inserted.
        ''' </summary>
        Public Function Update_(ByVal RowID_ As Long, ByVal TechnicalNo_ As String, ByVal RowDesc_ As String) As Boolean
            Dim _Return As Boolean = False
            Dim _Command As New SqlClient.SqlCommand

            Try
                Dim FieldsName_() As Object = {TechnicalNo, RowDesc}
                Dim FieldsValue_() As Object = {TechnicalNo_, RowDesc_}
                ' The builder gets the filter text containing @RowID; that parameter is added to
                ' the returned command below, before it runs.
                _Command = SQL_Builder.Build_Update_Command(TableName_, FieldsName_, FieldsValue_, "(RowID = @RowID)")
                _Command.Connection = Connection_ : _Command.Transaction = Transaction_ : _Command.CommandTimeout = 300
                _Command.Parameters.AddWithValue("@RowID", RowID_)
                _Command.ExecuteNonQuery()
                _Return = True

            Catch Ex As SqlClient.SqlException
                With Err_
                    .ErrDesc = Ex.Message
                    .ErrNumber = Err.Number & "/" & Ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Update_"
                End With
            Catch
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Update_"
                End With
            Finally
                _Command.Dispose()
            End Try

            Return _Return
        End Function

        ''' <summary>
        ''' Removes the single row whose RowID matches, within the caller's transaction.
        ''' </summary>
        Public Function Delete_(ByVal RowID_ As Long) As Boolean
            Dim _Return As Boolean = False
            Dim _Command As New SqlClient.SqlCommand

            Try
                Dim FieldsName_() As Object = {RowID}
                Dim FieldsValue_() As Object = {RowID_}
                ' The one-element arrays pair the RowID column with RowID_, so the row is picked
                ' by its key alone.
                _Command = SQL_Builder.Build_Delete_Command(TableName_, FieldsName_, FieldsValue_)
                _Command.Connection = Connection_ : _Command.Transaction = Transaction_ : _Command.CommandTimeout = 300
                _Command.ExecuteNonQuery()
                _Return = True

            Catch Ex As SqlClient.SqlException
                With Err_
                    .ErrDesc = Ex.Message
                    .ErrNumber = Err.Number & "/" & Ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Delete_"
                End With
            Catch
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Delete_"
                End With
            Finally
                _Command.Dispose()
            End Try

            Return _Return
        End Function

        ''' <summary>
        ''' Returns the matching row in a DataTable, or a DataTable with no columns if the query
        ''' failed.
        ''' </summary>
        Public Function Select_By_RowID(ByVal RowID_ As Long) As System.Data.DataTable
            Dim _Return As New Data.DataSet
            Dim _DataAdapter As New SqlClient.SqlDataAdapter
            ' A separate connection means this read does not take part in the caller's
            ' transaction.
            Dim _Connection As New SqlClient.SqlConnection(CnString)

            Dim _Command As New SqlClient.SqlCommand
            Try
                _Connection.Open()

                _Command = SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
                _Command.Connection = _Connection : _Command.CommandTimeout = 2000
                _Command.Parameters.AddWithValue("@RowID", RowID_)

                ' Fill opens no connection here because it is already open; it adds the result set
                ' as Tables(0).
                _DataAdapter.SelectCommand = _Command : _DataAdapter.Fill(_Return)

            Catch Ex As SqlClient.SqlException
                With Err_
                    .ErrDesc = Ex.Message
                    .ErrNumber = Err.Number & "/" & Ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Select_By_RowID"
                End With
            Catch
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Select_By_RowID"
                End With
            Finally
                _Command.Dispose() : _DataAdapter.Dispose()
                If _Connection.State = ConnectionState.Open Then _Connection.Close()
            End Try

            ' When Fill did not run, for example because Open failed, the DataSet has no tables,
            ' so an empty DataTable is returned instead of raising an index error.
            If _Return.Tables.Count = 0 Then Return New Data.DataTable
            Return _Return.Tables(0)
        End Function

        ''' <summary>
        ''' Where_ is appended after "WHERE (1=1)", so it must be empty or start with a connector.
        ''' For example, " AND (TechnicalNo LIKE 'A%')" keeps only this good's rows in the current
        ''' company whose number starts with A.
        ''' </summary>
        Public Function Select_All(ByVal CM_Good_ID_ As Long, ByVal Where_ As String) As Data.DataTable
            Dim _Return As New Data.DataSet
            Dim _DataAdapter As New SqlClient.SqlDataAdapter
            Dim _Connection As New SqlClient.SqlConnection(CnString)

            Dim _Command As New SqlClient.SqlCommand
            Dim _SQL As String

            Try
                Dim _SelectSQL As String = ""
                ' The base query is fixed to the current company and the given good; the caller's
                ' filter only narrows it further.
                _SelectSQL &= "SELECT A.*" & vbCrLf
                _SelectSQL &= "FROM CM_GoodTechnicalNoH A " & vbCrLf
                _SelectSQL &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                _SelectSQL &= "AND (A.CM_Good_ID = @CM_Good_ID)" & vbCrLf
                _SelectSQL &= "" & vbCrLf

                _SQL = ""
                ' Under READ UNCOMMITTED this read can see rows that other open transactions have
                ' not yet committed.
                _SQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                _SQL &= "SELECT * FROM " & vbCrLf
                ' Wrapping the base query as derived table Q lets Where_ use bare column names
                ' without the A alias.
                _SQL &= "(" & _SelectSQL & ")Q" & vbCrLf
                _SQL &= "WHERE (1=1) " & vbCrLf
                ' Where_ is added as SQL text, not as a parameter, so its content runs as part of
                ' the statement.
                _SQL &= Where_ & vbCrLf
                _SQL &= "" & vbCrLf

                _Connection.Open()
                _Command.Connection = _Connection : _Command.CommandTimeout = 2000
                _Command.CommandType = CommandType.Text
                _Command.CommandText = _SQL

                With _Command
                    ' Company and good are bound as parameters; only Where_ is inserted as text.
                    .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@CM_Good_ID", CM_Good_ID_)
                End With

                _DataAdapter.SelectCommand = _Command : _DataAdapter.Fill(_Return)

            Catch Ex As SqlClient.SqlException
                With Err_
                    .ErrDesc = Ex.Message
                    .ErrNumber = Err.Number & "/" & Ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Select_All"
                End With
            Catch
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Select_All"
                End With
            Finally
                _Command.Dispose() : _DataAdapter.Dispose()
                If _Connection.State = ConnectionState.Open Then _Connection.Close()
            End Try

            If _Return.Tables.Count = 0 Then Return New Data.DataTable
            Return _Return.Tables(0)
        End Function

        ''' <summary>
        ''' Returns True when no other row of the same good in the current company has this
        ''' technical number. Pass the edited row's RowID so that row does not count against itself.
        ''' </summary>
        Public Function IsUnique_TechnicalNo(ByVal TechnicalNo_ As String, ByVal CM_Good_ID_ As Long, ByVal RowID_ As Long) As Boolean
            Dim _Return As Boolean = False

            Dim _Connection As New SqlClient.SqlConnection(CnString)
            Dim _Command As New SqlClient.SqlCommand

            Dim _SQL As String

            Try
                _SQL = ""
                _SQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                _SQL &= "SELECT COUNT(*) " & vbCrLf
                _SQL &= "FROM CM_GoodTechnicalNoH A" & vbCrLf
                _SQL &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                _SQL &= "AND (A.CM_Good_ID = @CM_Good_ID)" & vbCrLf
                ' A match on any of the three forms counts, so a value that differs only in the
                ' forms produced by Validating.GetFarsi or GetArabic is still a duplicate.
                _SQL &= "AND ((A.TechnicalNo = @RowName)" & vbCrLf
                _SQL &= "OR (A.TechnicalNo = @RowName_Farsi)" & vbCrLf
                _SQL &= "OR (A.TechnicalNo = @RowName_Arabic))" & vbCrLf
                ' Example: editing row 7 when rows 7 and 12 share the number gives a count of 1,
                ' because 7 is excluded, so the result is False.
                _SQL &= "AND (A.RowID <> @RowID)" & vbCrLf
                _SQL &= "" & vbCrLf

                _Connection.Open()
                _Command.Connection = _Connection : _Command.CommandTimeout = 2000
                _Command.CommandType = CommandType.Text
                _Command.CommandText = _SQL

                With _Command
                    .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@CM_Good_ID", CM_Good_ID_)
                    .Parameters.AddWithValue("@RowName", TechnicalNo_)
                    ' The two extra parameters hold the Farsi and Arabic forms of the same input,
                    ' for the comparison above.
                    .Parameters.AddWithValue("@RowName_Farsi", Validating.GetFarsi(TechnicalNo_))
                    .Parameters.AddWithValue("@RowName_Arabic", Validating.GetArabic(TechnicalNo_))
                    .Parameters.AddWithValue("@RowID", RowID_)
                End With

                ' The count maps to the result: 0 gives True, and any other count gives False.
                Dim _Count As Int64 = Validating.GetNumericValue(_Command.ExecuteScalar, 0)
                If _Count = 0 Then _Return = True Else _Return = False

            Catch Ex As SqlClient.SqlException
                With Err_
                    .ErrDesc = Ex.Message
                    .ErrNumber = Err.Number & "/" & Ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "IsUnique_CM_MeasureUnit_ID"
                End With
            Catch
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "IsUnique_CM_MeasureUnit_ID"
                End With
            Finally
                ' The command is released here but not disposed, unlike the Select methods;
                ' closing the connection is what ends the session.
                _Command = Nothing
                If _Connection.State = ConnectionState.Open Then _Connection.Close()
            End Try

            Return _Return
        End Function

        ''' <summary>
        ''' Counts rows by good only; unlike Select_All and IsUnique_TechnicalNo, this query has no
        ''' company filter.
        ''' </summary>
        Public Function Get_Count_RowID(ByVal CM_Good_ID_ As Long) As Long
            ' Starts at -1 so a caller can tell a failed query from a good with zero rows.
            Dim _Return As Long = -1

            Dim _Connection As New SqlClient.SqlConnection(CnString)
            Dim _Command As New SqlClient.SqlCommand

            Dim _SQL As String

            Try
                _SQL = ""
                _SQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                ' COUNT(A.RowID) counts every row whose RowID is not null; a good with no rows
                ' gives 0, not -1.
                _SQL &= "SELECT COUNT(A.RowID) " & vbCrLf
                _SQL &= "FROM CM_GoodTechnicalNoH A" & vbCrLf
                _SQL &= "WHERE (A.CM_Good_ID = @CM_Good_ID)" & vbCrLf
                _SQL &= "" & vbCrLf

                _Connection.Open()
                _Command.Connection = _Connection
                _Command.CommandType = CommandType.Text
                _Command.CommandText = _SQL

                _Command.Parameters.AddWithValue("@CM_Good_ID", CM_Good_ID_)

                ' No CommandTimeout is set here, so the ADO.NET default of 30 seconds applies,
                ' instead of the 2000 used by the other reads.
                _Return = Validating.GetNumericValue(_Command.ExecuteScalar, -1)

            Catch Ex As SqlClient.SqlException
                With Err_
                    .ErrDesc = Ex.Message
                    .ErrNumber = Err.Number & "/" & Ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Get_Count_RowID"
                End With
            Catch
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Get_Count_RowID"
                End With
            Finally
                _Command = Nothing
                If _Connection.State = ConnectionState.Open Then _Connection.Close()
            End Try

            Return _Return
        End Function

        ''' <summary>
        ''' Returns the technical number stored for the row, or an empty string when the row is not
        ''' found or the query fails.
        ''' </summary>
        Public Function Get_TechnicalNo(ByVal RowID_ As Long) As String
            Dim _Return As String = ""

            Dim _Connection As New SqlClient.SqlConnection(CnString)
            Dim _Command As New SqlClient.SqlCommand

            Dim _SQL As String

            Try
                _SQL = ""
                _SQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                ' Only the first column of the first row reaches ExecuteScalar, and a RowID lookup
                ' gives at most one match.
                _SQL &= "SELECT TechnicalNo " & vbCrLf
                _SQL &= "FROM CM_GoodTechnicalNoH A" & vbCrLf
                _SQL &= "WHERE (A.RowID = @RowID)" & vbCrLf
                _SQL &= "" & vbCrLf

                _Connection.Open()
                _Command.Connection = _Connection : _Command.CommandTimeout = 2000
                _Command.CommandType = CommandType.Text
                _Command.CommandText = _SQL

                _Command.Parameters.AddWithValue("@RowID", RowID_)

                ' When no row matches, ExecuteScalar returns Nothing, and the result starts as an
                ' empty string, so an empty string is the expected outcome for that case.
                _Return = Validating.GetStringValue(_Command.ExecuteScalar, "")

            Catch Ex As SqlClient.SqlException
                With Err_
                    .ErrDesc = Ex.Message
                    .ErrNumber = Err.Number & "/" & Ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Get_TechnicalNo"
                End With
            Catch
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Get_TechnicalNo"
                End With
            Finally
                _Command = Nothing
                If _Connection.State = ConnectionState.Open Then _Connection.Close()
            End Try

            Return _Return
        End Function

#End Region

    End Class
End Namespace
