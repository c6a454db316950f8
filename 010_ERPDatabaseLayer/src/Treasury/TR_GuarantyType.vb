Imports ERP_Common
Imports ERP_Common.PublicVariables
Imports WelmeviaLibrary

Namespace Treasury
''' <summary>
''' Wraps the TR_GuarantyType table with insert, update, delete, lookup and name-uniqueness
''' operations. The three write methods run on the caller's Connection and Transaction, so one
''' transaction can hold several writes. The read methods and IsUnique_RowName instead open and
''' close their own connection from CnString. Company, user, date and time columns are filled from
''' session values rather than from parameters. Write methods and IsUnique_RowName swallow failures:
''' they record them in Err_ and return False. The two select methods record the failure in Err_ and
''' then rethrow it.
''' </summary>
Public Class TR_GuarantyType

#Region "Constructors"
    ''' <summary>
    ''' Prefix joined with each method's name to build the routine name stored in Err_.ErrRutine,
    ''' e.g. "ERP_DatabaseLayer.Treasury.TR_GuarantyType.Insert_".
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Treasury.TR_GuarantyType."
    ''' <summary>
    ''' Table name handed to the SQL_Builder calls; Select_All and IsUnique_RowName write the table
    ''' name into their SQL text directly.
    ''' </summary>
    Public Const TableName_ As String = "TR_GuarantyType"

    ''' <summary>
    ''' Leaves Transaction and Connection as Nothing, so both must be set through the properties
    ''' before Insert_, Update_ or Delete_ can execute.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Binds the write methods to an existing connection and transaction; the transaction must
    ''' belong to that connection.
    ''' </summary>
    Public Sub New(ByVal _Transaction As SqlClient.SqlTransaction, ByVal _Connection As SqlClient.SqlConnection)
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub

#End Region


#Region "Enums"
#End Region

#Region "Variables And Constants"
    'Common
    Public Const RowID As String = "RowID"
    ''' <summary>
    ''' Column-name constants, used as the column lists for the builder calls; the string values
    ''' must match the database column names exactly.
    ''' </summary>
    Public Const GN_Company_ID As String = "GN_Company_ID"
    Public Const TR_Fix_GuarantyTypeCategory_ID As String = "TR_Fix_GuarantyTypeCategory_ID"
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

    'Optional
    Public Const UniqueIdentifierValue As String = "UniqueIdentifierValue"

#End Region

#Region "Public Properties"
    ''' <summary>
    ''' Shared by all three write methods. When the connection has a pending transaction, ADO.NET
    ''' requires the command to carry it, so this must be that transaction.
    ''' </summary>
    Private Transaction_ As SqlClient.SqlTransaction
    Public Property Transaction() As SqlClient.SqlTransaction
        Get
            Return Transaction_
        End Get
        Set(ByVal Value As SqlClient.SqlTransaction)
            Transaction_ = Value
        End Set
    End Property

    ''' <summary>
    ''' Connection used only by the write methods; this class neither opens nor closes it, so the
    ''' caller owns its lifetime.
    ''' </summary>
    Private Connection_ As SqlClient.SqlConnection
    Public Property Connection() As SqlClient.SqlConnection
        Get
            Return Connection_
        End Get
        Set(ByVal Value As SqlClient.SqlConnection)
            Connection_ = Value
        End Set
    End Property

#End Region

#Region "Private Properties"

#End Region

#Region "Private Methods"

#End Region

#Region "Public Methods"
    ''' <summary>
    ''' Adds one row and returns True when at least one row was affected. On any exception it
    ''' returns False and leaves the details in Err_.
    ''' </summary>
    Public Function Insert_(ByVal TR_Fix_GuarantyTypeCategory_ID_ As Int32, ByVal RowName_ As String, ByVal RowDesc_ As String, ByVal UniqueIdentifierValue_ As String) As Boolean
        Const MethodName As String = ClassFullName_ & "Insert_"
        Dim mRecordAffected As Boolean = False
        Dim mCommand As New SqlClient.SqlCommand
        Try
            ' Company and inserting user come from the current session, not from the caller, so a
            ' row is always stamped with whoever is logged in.
            Dim mGN_Company_ID As Int32 = CurrentCompanyInfo_.RowID
            Dim mInsertedBy As Int32 = CurrentUserInfo_.RowID
            Dim mFDateInsert As String = FarsiDate.strFarsiDate
            Dim mFTimeInsert As String = WelmeviaLibrary.Common.Common.MyFormatTime()
            ' mColumns and mValues are parallel by position. Adding or reordering a column in one
            ' array without the other would put values under the wrong columns.
            Dim mColumns As Object() = {TR_GuarantyType.GN_Company_ID, _
                                        TR_GuarantyType.TR_Fix_GuarantyTypeCategory_ID, _
                                        TR_GuarantyType.RowName, _
                                        TR_GuarantyType.RowDesc, _
                                        TR_GuarantyType.UniqueIdentifierValue, _
                                        TR_GuarantyType.InsertedBy, _
                                        TR_GuarantyType.FDateInsert, _
                                        TR_GuarantyType.FTimeInsert}
            Dim mValues As Object() = {mGN_Company_ID, _
                                        TR_Fix_GuarantyTypeCategory_ID_, _
                                        RowName_, _
                                        RowDesc_, _
                                        UniqueIdentifierValue_, _
                                        mInsertedBy, _
                                        mFDateInsert, _
                                        mFTimeInsert}
            ' The builder replaces the command created at declaration, so the connection and
            ' transaction are attached only after this call.
            mCommand = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.[Build_Insert_Command](TableName_, mColumns, mValues)
            mCommand.Connection = Connection_
            mCommand.Transaction = Transaction_
            If mCommand.ExecuteNonQuery() > 0 Then mRecordAffected = True

        Catch SqlExp As SqlClient.SqlException
            ' ErrNumber joins the VB Err.Number and the SqlException error code with "/", e.g.
            ' "5/-2146232060".
            Err_.ErrDesc = SqlExp.Message
            Err_.ErrNumber = Err.Number & "/" & CType(SqlExp, SqlClient.SqlException).ErrorCode
            Err_.ErrRutine = MethodName

        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = MethodName

        Finally
            ' Runs on success and failure alike, releasing the command; the connection stays open
            ' for the caller.
            mCommand.Dispose()
        End Try
        Return mRecordAffected

    End Function

    ''' <summary>
    ''' Rewrites the name, description and active flag of the row with RowID_. It also stamps the
    ''' updating user, date and time. Returns False when no row matches or on an exception, which is
    ''' recorded in Err_.
    ''' </summary>
    Public Function Update_(ByVal RowID_ As Int64, ByVal RowName_ As String, ByVal RowDesc_ As String, ByVal IsActive_ As Boolean) As Boolean
        Const MethodName As String = ClassFullName_ & "Update_"
        Dim mRecordAffected As Boolean = False
        Dim mCommand As New SqlClient.SqlCommand
        Try
            Dim mUpdatedBy As Int32 = CurrentUserInfo_.RowID
            Dim mFDateUpdate As String = FarsiDate.strFarsiDate
            Dim mFTimeUpdate As String = WelmeviaLibrary.Common.Common.MyFormatTime()
            ' These two values are SQL expressions marked with the <<Sql_Keyword>> prefix, not
            ' plain data. They go to Build_Update_Command in the same position-matched arrays as
            ' the other values.
            Dim mUpdateServerDateTime As String = "<<Sql_Keyword>> GETDATE() "
            Dim mRowUpdateVersion As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "
            Dim mColumns As Object() = {TR_GuarantyType.RowName, _
                                        TR_GuarantyType.IsActive, _
                                        TR_GuarantyType.RowDesc, _
                                        TR_GuarantyType.UpdatedBy, _
                                        TR_GuarantyType.FDateUpdate, _
                                        TR_GuarantyType.FTimeUpdate, _
                                        TR_GuarantyType.UpdateServerDateTime, _
                                        TR_GuarantyType.RowUpdateVersion}
            Dim mValues As Object() = {RowName_, _
                                        IsActive_, _
                                        RowDesc_, _
                                        mUpdatedBy, _
                                        mFDateUpdate, _
                                        mFTimeUpdate, _
                                        mUpdateServerDateTime, _
                                        mRowUpdateVersion}
            ' The row is selected only by RowID; company is not part of this condition.
            mCommand = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.[Build_Update_Command](TableName_, mColumns, mValues, "(RowID = @RowID)")
            mCommand.Connection = Connection_
            mCommand.Transaction = Transaction_
            ' The @RowID parameter is added after building because the builder receives the
            ' condition only as text.
            mCommand.Parameters.AddWithValue("@RowID", RowID_)
            If mCommand.ExecuteNonQuery() > 0 Then mRecordAffected = True

        Catch SqlExp As SqlClient.SqlException
            Err_.ErrDesc = SqlExp.Message
            Err_.ErrNumber = Err.Number & "/" & CType(SqlExp, SqlClient.SqlException).ErrorCode
            Err_.ErrRutine = MethodName

        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = MethodName

        Finally
            mCommand.Dispose()
        End Try
        Return mRecordAffected

    End Function

    ''' <summary>
    ''' Removes the row whose RowID equals RowID_ and returns True if a row was removed. Returns
    ''' False when nothing matched or on an exception, which is recorded in Err_.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Int64) As Boolean
        Const MethodName As String = ClassFullName_ & "Delete_"
        Dim mRecordAffected As Boolean = False
        Dim mCommand As New SqlClient.SqlCommand
        Try
            Dim mColumns As Object() = {TR_GuarantyType.RowID}
            Dim mValues As Object() = {RowID_}
            ' The single column/value pair becomes the delete condition, so the delete matches on
            ' RowID alone.
            mCommand = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.[Build_Delete_Command](TableName_, mColumns, mValues)
            mCommand.Connection = Connection_
            mCommand.Transaction = Transaction_
            If mCommand.ExecuteNonQuery() > 0 Then mRecordAffected = True

        Catch SqlExp As SqlClient.SqlException
            Err_.ErrDesc = SqlExp.Message
            Err_.ErrNumber = Err.Number & "/" & CType(SqlExp, SqlClient.SqlException).ErrorCode
            Err_.ErrRutine = MethodName

        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = MethodName

        Finally
            mCommand.Dispose()
        End Try
        Return mRecordAffected

    End Function

    ''' <summary>
    ''' Returns the table's rows with the given RowID as a DataTable, which is empty when none
    ''' match. It reads on its own connection, independent of the Connection and Transaction
    ''' properties.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Int64) As DataTable
        Const MethodName As String = ClassFullName_ & "Select_By_RowID"
        Dim mDataSet As New DataSet
        Dim mDataAdapter As New SqlClient.SqlDataAdapter
        ' A fresh connection from CnString, closed in Finally whether the fill succeeds or fails.
        Dim mSqlConnection As New SqlClient.SqlConnection(CnString)
        Dim mCommand As New SqlClient.SqlCommand
        With mCommand
            Try
                mSqlConnection.Open()
                mCommand = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.[Build_SelectAll_Command](TableName_, "RowID = @RowID")
                mCommand.Connection = mSqlConnection
                mCommand.Parameters.AddWithValue("@RowID", RowID_)
                mDataAdapter.SelectCommand = mCommand
                mDataAdapter.Fill(mDataSet)

            Catch sqlExp As SqlClient.SqlException
                With Err_
                    .ErrDesc = sqlExp.Message
                    .ErrNumber = String.Concat(Err.Number, ControlChars.CrLf, sqlExp.ErrorCode)
                    .ErrRutine = MethodName
                End With
                ' Unlike the write methods, the error is rethrown after being recorded, so the
                ' caller sees the exception.
                Throw

            Catch ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = MethodName
                End With
                Throw

            Finally
                mCommand.Dispose()
                mDataAdapter.Dispose()
                If mSqlConnection.State = ConnectionState.Open Then mSqlConnection.Close()
            End Try
        End With
        ' Fill always adds a result table to the set, so Tables(0) exists on every successful
        ' path.
        Return mDataSet.Tables(0)

    End Function

    ''' <summary>
    ''' Returns the current company's guaranty types with the category name and the inserting and
    ''' updating user names joined in. It filters by active state and then by the caller's extra
    ''' condition.
    ''' </summary>
    Public Function Select_All(ByVal IsActive_ As ERP_Common.Enums.IsActive, ByVal Where_ As String) As DataTable
        Const MethodName As String = ClassFullName_ & "Select_All"
        Dim mDataSet As New DataSet
        Dim mDataAdapter As New SqlClient.SqlDataAdapter
        Dim mSqlConnection As New SqlClient.SqlConnection(CnString)
        Dim mCommand As New SqlClient.SqlCommand
        With mCommand
            Try
                Dim mIsActive As String = ""
                ' NoMatter adds no filter. Yes and No add a filter on A.IsActive; any other value
                ' adds no filter.
                Select Case IsActive_
                    Case Enums.IsActive.NoMatter
                        mIsActive = ""
                    Case Enums.IsActive.Yes
                        mIsActive = "and (A.IsActive=1)"
                    Case Enums.IsActive.No
                        mIsActive = "and (A.IsActive=0)"
                End Select

                Dim mSql As String = ""
                mSql += "SELECT A.*" & ControlChars.CrLf
                mSql += ",GTC.RowName AS TR_Fix_GuarantyTypeCategory_ID_N" & ControlChars.CrLf
                mSql += ",U1.RowName AS InsertedBy_N" & ControlChars.CrLf
                mSql += ",U2.RowName AS UpdatedBy_N" & ControlChars.CrLf
                mSql += "FROM TR_GuarantyType A " & ControlChars.CrLf
                mSql += "LEFT JOIN TR_Fix_GuarantyTypeCategory GTC ON A.TR_Fix_GuarantyTypeCategory_ID = GTC.RowID" & ControlChars.CrLf
                mSql += "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & ControlChars.CrLf
                mSql += "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & ControlChars.CrLf
                ' "WHERE (1=1)" lets every later condition start with AND, whichever optional
                ' parts are present.
                mSql += "WHERE (1=1)" & ControlChars.CrLf
                mSql += "AND (A.GN_Company_ID = @GN_Company_ID)" & ControlChars.CrLf
                mSql += mIsActive & ControlChars.CrLf

                Dim mCommandText As String = ""
                ' Read uncommitted lets this read see rows other transactions have not committed
                ' yet, and it avoids waiting on their locks.
                mCommandText += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & ControlChars.CrLf
                mCommandText += "SELECT * FROM " & ControlChars.CrLf
                mCommandText += "(" & mSql & ")Q" & ControlChars.CrLf
                mCommandText += "WHERE (1=1) " & ControlChars.CrLf
                ' Where_ is appended as raw text after "WHERE (1=1)". It must start with AND and
                ' can use the outer Q columns, including the joined aliases. For example, "AND
                ' (TR_Fix_GuarantyTypeCategory_ID_N = N'x')" works, while a condition on
                ' GTC.RowName would not resolve at this level.
                mCommandText += Where_ & ControlChars.CrLf
                mCommandText += ControlChars.CrLf
                mSqlConnection.Open()
                mCommand.Connection = mSqlConnection
                mCommand.CommandType = CommandType.Text
                mCommand.CommandText = mCommandText
                ' The company filter is a parameter, so only rows of the logged-in company are
                ' returned whatever Where_ holds.
                mCommand.Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                mDataAdapter.SelectCommand = mCommand
                mDataAdapter.Fill(mDataSet)

            Catch sqlExp As SqlClient.SqlException
                With Err_
                    .ErrDesc = sqlExp.Message
                    .ErrNumber = String.Concat(Err.Number, ControlChars.CrLf, sqlExp.ErrorCode)
                    .ErrRutine = MethodName
                End With
                Throw

            Catch ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = MethodName
                End With
                Throw

            Finally
                mCommand.Dispose()
                mDataAdapter.Dispose()
                If mSqlConnection.State = ConnectionState.Open Then mSqlConnection.Close()
            End Try
        End With
        Return mDataSet.Tables(0)

    End Function

    ''' <summary>
    ''' Returns True when no other row in the same company and category has this name. Pass the
    ''' edited row's RowID_ so the row does not match itself; for a new row, pass a value no row
    ''' has.
    ''' </summary>
    Public Function IsUnique_RowName(ByVal TR_Fix_GuarantyTypeCategory_ID_ As Int32, ByVal RowName_ As String, ByVal RowID_ As Int64) As Boolean
        Const MethodName As String = ClassFullName_ & "IsUnique_RowName"
        Dim mResult As Boolean = False
        Dim mSqlConnection As New SqlClient.SqlConnection(CnString)
        Dim mCommand As New SqlClient.SqlCommand
        Try
            Dim mCommandText As String = ""
            mCommandText += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & ControlChars.CrLf
            mCommandText += "SELECT COUNT(*) " & ControlChars.CrLf
            mCommandText += "FROM TR_GuarantyType A" & ControlChars.CrLf
            mCommandText += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & ControlChars.CrLf
            mCommandText += "AND (A.TR_Fix_GuarantyTypeCategory_ID = @TR_Fix_GuarantyTypeCategory_ID)" & ControlChars.CrLf
            ' A name counts as taken if it matches the text as given or either of the GetFarsi or
            ' GetArabic forms built from it.
            mCommandText += "AND ((A.RowName = @RowName)" & ControlChars.CrLf
            mCommandText += "OR (A.RowName = @RowName_Farsi)" & ControlChars.CrLf
            mCommandText += "OR (A.RowName = @RowName_Arabic))" & ControlChars.CrLf
            mCommandText += "AND (A.RowID <> @RowID)" & ControlChars.CrLf
            mCommandText += ControlChars.CrLf
            mSqlConnection.Open()
            mCommand.Connection = mSqlConnection
            mCommand.CommandType = CommandType.Text
            mCommand.CommandText = mCommandText
            With mCommand
                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@TR_Fix_GuarantyTypeCategory_ID", TR_Fix_GuarantyTypeCategory_ID_)
                .Parameters.AddWithValue("@RowName", RowName_)
                ' The two converted forms of RowName_ fill the extra comparison parameters used in
                ' the OR conditions.
                .Parameters.AddWithValue("@RowName_Farsi", WelmeviaValidation.Validating.GetFarsi(RowName_))
                .Parameters.AddWithValue("@RowName_Arabic", WelmeviaValidation.Validating.GetArabic(RowName_))
                .Parameters.AddWithValue("@RowID", RowID_)
                ' COUNT(*) is compared with 0. A count of 0 gives True; a count of 1 or more, such
                ' as 2 existing matches, gives False.
                If CType(WelmeviaValidation.Validating.GetNumericValue(mCommand.ExecuteScalar(), 0), Int64) = 0 Then
                    mResult = True
                Else
                    mResult = False
                End If
            End With

        Catch SqlExp As SqlClient.SqlException
            ' On any exception mResult stays False, so a failed check reports the name as not
            ' unique.
            Err_.ErrDesc = SqlExp.Message
            Err_.ErrNumber = Err.Number & "/" & CType(SqlExp, SqlClient.SqlException).ErrorCode
            Err_.ErrRutine = MethodName

        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = MethodName

        Finally
            ' The command reference is cleared rather than disposed; the private connection is
            ' closed if it was opened.
            mCommand = Nothing
            If mSqlConnection.State = ConnectionState.Open Then mSqlConnection.Close()
        End Try
        Return mResult

    End Function

#End Region

End Class
End Namespace
