Imports WelmeviaLibrary
Imports WelmeviaLibrary.WelmeviaSQL
Imports WelmeviaLibrary.WelmeviaValidation
Imports ERP_Common

Namespace Treasury
''' <summary>
''' Stores and reads the rows of one table for the current company, which PublicVariables supplies.
''' Insert_, Update_ and Delete_ build their commands through SQL_Builder and run them on the
''' Connection and Transaction given to the instance, so the caller controls commit and rollback.
''' The select methods and IsUnique_RowName ignore those two values and open and close their own
''' connection from PublicVariables.CnString. The write methods and IsUnique_RowName catch every
''' exception, record it in PublicVariables.Err_ and return False, while the two selects record it
''' and rethrow it.
''' </summary>
Public Class TR_GuarantyTypeObverse
    ''' <summary>
    ''' Prefix joined to a method name to fill ErrRutine, e.g.
    ''' "ERP_DatabaseLayer.Treasury.TR_GuarantyTypeObverse.Insert_".
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Treasury.TR_GuarantyTypeObverse."
#Region "language"

    ''' <summary>
    ''' These names are passed to SQL_Builder by the write methods, but Select_All and
    ''' IsUnique_RowName spell the same table and column names inside their own SQL text, so a
    ''' rename must be made in both places.
    ''' </summary>
    Public Const TableName_ As String = "TR_GuarantyTypeObverse"

    Public Const RowID As String = "RowID"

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
    Public Const UniqueIdentifierValue As String = "UniqueIdentifierValue"

#End Region

    ''' <summary>
    ''' Used only by Insert_, Update_ and Delete_, which copy both onto each command; nothing here
    ''' opens, commits or closes them.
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
    ''' The caller owns both objects and must open the connection before any write method runs.
    ''' </summary>
    Public Sub New(ByVal _Transaction As SqlClient.SqlTransaction, ByVal _Connection As SqlClient.SqlConnection)
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub
    ''' <summary>
    ''' Leaves Connection and Transaction as Nothing; a write run with no connection throws inside
    ''' its Try, so it only records the error and returns False.
    ''' </summary>
    Public Sub New()

    End Sub

#Region "Methods"

    ''' <summary>
    ''' Company and insert-user come from PublicVariables, not from the arguments; IsActive and
    ''' RowUpdateVersion are not written here, so the table supplies them.
    ''' </summary>
    Public Function Insert_(ByVal TR_Fix_GuarantyTypeCategory_ID_ As Integer, ByVal RowName_ As String, ByVal RowDesc_ As String, ByVal UniqueIdentifierValue_ As String) As Boolean
        Dim Result = False
        Dim SQL_ As New SqlClient.SqlCommand
        Try

            Dim CurrentCompanyID_ As Integer = PublicVariables.CurrentCompanyInfo_.RowID
            Dim CurrentUserID_ As Integer = PublicVariables.CurrentUserInfo_.RowID
            Dim fDate_ As String = FarsiDate.strFarsiDate
            Dim fTime_ As String = WelmeviaLibrary.Common.Common.MyFormatTime

            ' Columns_ and Values_ are parallel: the column at index i takes the value at index i,
            ' so both arrays must change together.
            Dim Columns_() As Object = {GN_Company_ID, TR_Fix_GuarantyTypeCategory_ID, RowName, RowDesc, UniqueIdentifierValue, InsertedBy, FDateInsert, FTimeInsert}
            Dim Values_() As Object = {CurrentCompanyID_, TR_Fix_GuarantyTypeCategory_ID_, RowName_, RowDesc_, UniqueIdentifierValue_, CurrentUserID_, fDate_, fTime_}
            SQL_ = SQL_Builder.Build_Insert_Command(TableName_, Columns_, Values_)
            SQL_.Connection = Connection_
            SQL_.Transaction = Transaction_
            ' One affected row gives True; a command that runs but touches no row returns False
            ' without filling Err_.
            Dim Value_ = SQL_.ExecuteNonQuery
            If Value_ > 0 Then
                Result = True
            End If
        Catch ex As SqlClient.SqlException
            ' For SQL errors ErrNumber joins the VB error number and SqlException.ErrorCode with
            ' "/", so the text can be split to get each part.
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Insert_"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Insert_"
            End With
        Finally
            ' Runs on success and failure alike; the connection is left open because the caller
            ' owns it.
            SQL_.Dispose()
        End Try
        Return Result
    End Function
    ''' <summary>
    ''' Only name, description and IsActive can change; company and category keep their inserted
    ''' values.
    ''' </summary>
    Public Function Update_(ByVal RowID_ As Long, ByVal RowName_ As String, ByVal RowDesc_ As String, ByVal IsActive_ As Boolean) As Boolean
        Dim Result = False
        Dim SQL_ As New SqlClient.SqlCommand
        Try

            Dim CurrentUserID_ As Integer = PublicVariables.CurrentUserInfo_.RowID
            Dim fDate_ As String = FarsiDate.strFarsiDate
            Dim fTime_ As String = WelmeviaLibrary.Common.Common.MyFormatTime
            ' These two strings start with the same marker as text, so SQL_Builder receives SQL
            ' expressions (server time and the stored version plus one) in place of literal
            ' values.
            Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
            Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

            Dim Columns_() As Object = {RowName, IsActive, RowDesc, UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime, RowUpdateVersion}
            Dim Values_() As Object = {RowName_, IsActive_, RowDesc_, CurrentUserID_, fDate_, fTime_, UpdateServerDateTime_, RowUpdateVersion_}

            ' The filter text names @RowID, so the parameter must be added to the returned command
            ' before it runs.
            SQL_ = SQL_Builder.Build_Update_Command(TableName_, Columns_, Values_, "(RowID = @RowID)")
            SQL_.Connection = Connection_
            SQL_.Transaction = Transaction_
            SQL_.Parameters.AddWithValue("@RowID", RowID_)
            Dim Value_ = SQL_.ExecuteNonQuery
            ' An unknown RowID_ updates nothing, so this stays False and Err_ is left untouched.
            If Value_ > 0 Then
                Result = True
            End If
        Catch ex As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Update_"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Update_"
            End With
        Finally
            SQL_.Dispose()
        End Try
        Return Result
    End Function
    ''' <summary>
    ''' Removes the row whose RowID matches; a missing row gives False with no error recorded.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Long) As Boolean
        Dim Result = False
        Dim SQL_ As New SqlClient.SqlCommand
        Try
            Dim Columns_() As Object = {RowID}
            Dim Values_() As Object = {RowID_}
            SQL_ = SQL_Builder.Build_Delete_Command(TableName_, Columns_, Values_)
            SQL_.Connection = Connection_
            SQL_.Transaction = Transaction_
            Dim Value_ = SQL_.ExecuteNonQuery
            If Value_ > 0 Then
                Result = True
            End If
        Catch ex As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Delete_"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Delete_"
            End With
        Finally
            SQL_.Dispose()
        End Try
        Return Result
    End Function

#End Region

#Region "Selects"

    ''' <summary>
    ''' Returns the table's own columns only, without the name columns that Select_All joins in.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable
        Dim Dtst As New DataSet
        Dim Adptr As New SqlClient.SqlDataAdapter
        ' This local hides the Connection field, so the query runs on a separate connection
        ' outside the instance's Transaction.
        Dim Connection_ As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim SQL_ As New SqlClient.SqlCommand
        Try
            Connection_.Open()
            SQL_ = SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
            SQL_.Connection = Connection_
            SQL_.Parameters.AddWithValue("@RowID", RowID_)
            Adptr.SelectCommand = SQL_
            Adptr.Fill(Dtst)
        Catch ex As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
            ' Unlike the write methods, the error is rethrown after it is recorded, so callers get
            ' an exception and no table.
            Throw
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
            Throw
        Finally
            SQL_.Dispose()
            Adptr.Dispose()
            If Connection_.State = ConnectionState.Open Then
                Connection_.Close()
            End If
        End Try
        ' Reached only after Fill succeeded; a RowID that no row has yields a table with zero
        ' rows.
        Return Dtst.Tables(0)
    End Function
    ''' <summary>
    ''' Where_ is added as raw SQL text after the outer "WHERE (1=1)", so it must begin with AND or
    ''' OR and may use every column of Q, including the _N name columns.
    ''' </summary>
    Public Function Select_All(ByVal IsActive_ As Enums.IsActive, ByVal Where_ As String) As DataTable
        Dim Dtst As New DataSet
        Dim Adptr As New SqlClient.SqlDataAdapter
        Dim Connection_ As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim SQL_ As New SqlClient.SqlCommand
        Try
            Dim __IsActive As String = ""
            ' Active adds "and (A.IsActive=1)", DeActive adds "and (A.IsActive=0)"; All, or any
            ' other value, adds nothing and returns rows of every state.
            Select Case IsActive_
                Case Enums.IsActive.All
                    __IsActive = ""
                Case Enums.IsActive.Active
                    __IsActive = "and (A.IsActive=1)"
                Case Enums.IsActive.DeActive
                    __IsActive = "and (A.IsActive=0)"
            End Select
            Dim C1 As String = ""
            C1 += "SELECT A.*" & vbCrLf
            C1 += ",GTC.RowName AS TR_Fix_GuarantyTypeCategory_ID_N" & vbCrLf
            C1 += ",U1.RowName AS InsertedBy_N" & vbCrLf
            C1 += ",U2.RowName AS UpdatedBy_N" & vbCrLf
            C1 += "FROM TR_GuarantyTypeObverse A " & vbCrLf
            ' LEFT JOINs keep a row even when its category or user row is missing; the matching _N
            ' column is then NULL.
            C1 += "LEFT JOIN TR_Fix_GuarantyTypeCategory GTC ON A.TR_Fix_GuarantyTypeCategory_ID = GTC.RowID" & vbCrLf
            C1 += "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
            C1 += "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
            ' "(1=1)" lets every later condition begin with AND, whether or not one comes before
            ' it.
            C1 += "WHERE (1=1)" & vbCrLf
            C1 += "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            C1 += __IsActive & vbCrLf
            Dim SqlText As String = ""
            ' This session setting makes the read skip locks held by other transactions, so it may
            ' return changes they have not committed.
            SqlText += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SqlText += "SELECT * FROM " & vbCrLf
            ' Wrapping the inner query as Q lets Where_ filter on the joined name aliases, which a
            ' WHERE in the inner query could not see.
            SqlText += "(" & C1 & ")Q" & vbCrLf
            SqlText += "WHERE (1=1) " & vbCrLf
            SqlText += Where_ & vbCrLf
            SqlText += "" & vbCrLf
            Connection_.Open()
            SQL_.Connection = Connection_
            SQL_.CommandType = CommandType.Text
            SQL_.CommandText = SqlText
            ' Rows are limited to the current company whatever Where_ holds.
            SQL_.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
            Adptr.SelectCommand = SQL_
            Adptr.Fill(Dtst)
        Catch ex As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_All"
            End With
            Throw
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_All"
            End With
            Throw
        Finally
            SQL_.Dispose()
            Adptr.Dispose()
            If Connection_.State = ConnectionState.Open Then
                Connection_.Close()
            End If
        End Try
        Return Dtst.Tables(0)
    End Function

    ''' <summary>
    ''' آیا اسمی که قرار است تعریف شود تکراری است
    ''' </summary>
    Public Function IsUnique_RowName(ByVal TR_Fix_GuarantyTypeCategory_ID_ As Integer, ByVal RowName_ As String, ByVal RowID_ As Long) As Boolean
        ' Counts rows with the same company and category whose name matches, leaving out RowID_;
        ' pass the edited row's RowID on update, and a value no row has on insert.
        Dim Result = False
        Dim Connection_ As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim SQL_ As New SqlClient.SqlCommand
        Try
            Dim SqlText As String = ""
            SqlText += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SqlText += "SELECT COUNT(*) " & vbCrLf
            SqlText += "FROM TR_GuarantyTypeObverse A" & vbCrLf
            SqlText += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SqlText += "AND (A.TR_Fix_GuarantyTypeCategory_ID = @TR_Fix_GuarantyTypeCategory_ID)" & vbCrLf
            ' The name is compared as given and in the forms returned by Validating.GetFarsi and
            ' Validating.GetArabic, so a name that differs only in those letter forms counts as a
            ' duplicate.
            SqlText += "AND ((A.RowName = @RowName)" & vbCrLf
            SqlText += "OR (A.RowName = @RowName_Farsi)" & vbCrLf
            SqlText += "OR (A.RowName = @RowName_Arabic))" & vbCrLf
            ' Without this exclusion, saving a row under its unchanged name would find itself and
            ' report a duplicate.
            SqlText += "AND (A.RowID <> @RowID)" & vbCrLf
            SqlText += "" & vbCrLf
            Connection_.Open()
            SQL_.Connection = Connection_
            SQL_.CommandType = CommandType.Text
            SQL_.CommandText = SqlText
            With SQL_
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@TR_Fix_GuarantyTypeCategory_ID", TR_Fix_GuarantyTypeCategory_ID_)
                .Parameters.AddWithValue("@RowName", RowName_)
                .Parameters.AddWithValue("@RowName_Farsi", Validating.GetFarsi(RowName_))
                .Parameters.AddWithValue("@RowName_Arabic", Validating.GetArabic(RowName_))
                .Parameters.AddWithValue("@RowID", RowID_)
                ' GetNumericValue falls back to 0 for a non-numeric result; a count of 0 gives
                ' True and any count of 1 or more gives False.
                If CLng(Validating.GetNumericValue(SQL_.ExecuteScalar(), 0D)) = 0 Then
                    Result = True
                Else
                    Result = False
                End If
            End With
        Catch ex As SqlClient.SqlException
            ' Errors are not rethrown here, so a failed check returns False and looks the same as
            ' a duplicate; Err_ tells the two apart.
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "IsUnique_RowName"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "IsUnique_RowName"
            End With
        Finally
            ' The command is only released here, not disposed; the connection is closed because
            ' this method opened it.
            SQL_ = Nothing
            If Connection_.State = ConnectionState.Open Then
                Connection_.Close()
            End If
        End Try
        Return Result
    End Function

#End Region

End Class
End Namespace
