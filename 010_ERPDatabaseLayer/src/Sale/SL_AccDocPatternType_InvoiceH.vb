Namespace Sale
  ''' <summary>
  ''' Reads and writes rows of the SL_AccDocPatternType_InvoiceH table, always scoped to the current
  ''' company taken from ERP_Common.PublicVariables. The read methods (Select_By_RowID, Select_All,
  ''' IsUnique_RowName) each open and close their own connection from CnString, so they run outside
  ''' any caller transaction. Insert_, Update_ and Delete_ instead run on the Connection_ and
  ''' Transaction_ supplied through the constructor or properties, and leave opening, committing and
  ''' rolling back to the caller. On failure every method records the message, number and routine
  ''' name in the shared Err_ object; the selects then rethrow, while the others return False.
  ''' </summary>
  Public Class SL_AccDocPatternType_InvoiceH

#Region "Class Utility Methods & Variables"

    ''' <summary>
    ''' Prefix joined with each method's name to fill Err_.ErrRutine, e.g.
    ''' "...SL_AccDocPatternType_InvoiceH.Update_".
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Sale.SL_AccDocPatternType_InvoiceH."

    ''' <summary>
    ''' These constants are passed to the SQL builder as column names in the CN arrays, so each must
    ''' match the table's column name exactly.
    ''' </summary>
    Public Const TableName_ As String = "SL_AccDocPatternType_InvoiceH"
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
    ''' Read only by Insert_, Update_ and Delete_; the select methods never attach it to their
    ''' commands.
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

    Private Connection_ As SqlClient.SqlConnection

    Public Property Connection() As SqlClient.SqlConnection

      Get
        Return Connection_

      End Get
      Set(ByVal Value As SqlClient.SqlConnection)
        Connection_ = Value
      End Set
    End Property

    ''' <summary>
    ''' Used when writes must join a caller's transaction; the connection should be the one the
    ''' transaction belongs to.
    ''' </summary>
    Public Sub New(ByVal _Transaction As SqlClient.SqlTransaction, ByVal _Connection As SqlClient.SqlConnection)
      Transaction_ = _Transaction
      Connection_ = _Connection
    End Sub

    ''' <summary>
    ''' Leaves Connection_ and Transaction_ as Nothing, which is enough for the select methods;
    ''' writes need both set through the properties first.
    ''' </summary>
    Public Sub New()
    End Sub

#End Region

#Region "Select"

    ''' <summary>
    ''' Returns the row whose RowID matches, or an empty table when none does; unlike Select_All it
    ''' does not filter by company and has no user-name columns.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Int64) As DataTable
      Dim Command_ As New SqlClient.SqlCommand
      Dim Adapter_ As New SqlClient.SqlDataAdapter
      Dim DSet_ As New DataSet
      Dim msConnection As New SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)

      Try
        msConnection.Open()

        Command_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
        Command_.Connection = msConnection
        ' Reads allow 2000 seconds, while the write methods use 300.
        Command_.CommandTimeout = 2000
        Command_.Parameters.AddWithValue("@RowID", RowID_)

        Adapter_.SelectCommand = Command_
        Adapter_.Fill(DSet_)

      Catch SqlExp_ As SqlClient.SqlException
        ERP_Common.PublicVariables.Err_.ErrDesc = SqlExp_.Message
        ' Joins the VB error number and the SqlException error code with a slash so both are kept
        ' in one text field.
        ERP_Common.PublicVariables.Err_.ErrNumber = Err.Number & "/" & SqlExp_.ErrorCode
        ERP_Common.PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
        ' Rethrows after logging, so the caller gets the original exception and the Finally block
        ' still closes the connection.
        Throw
      Catch Exp_ As Exception
        ERP_Common.PublicVariables.Err_.ErrDesc = Err.Description
        ERP_Common.PublicVariables.Err_.ErrNumber = Err.Number
        ERP_Common.PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
        Throw
      Finally
        Command_.Dispose()
        Adapter_.Dispose()
        If msConnection.State = ConnectionState.Open Then msConnection.Close()
      End Try

      ' The DataTable stays usable after the connection is closed because Fill copied the rows
      ' into DSet_.
      Return DSet_.Tables(0)
    End Function

    ''' <summary>
    ''' Builds a two-level query: the inner one filters by company and active state and adds the
    ''' user names, and the outer one applies the caller's Where_ text.
    ''' </summary>
    Public Function Select_All(ByVal IsActive_ As ERP_Common.Enums.IsActive, ByVal Where_ As String) As DataTable
      Dim Command_ As New SqlClient.SqlCommand
      Dim Adapter_ As New SqlClient.SqlDataAdapter
      Dim DSet_ As New DataSet
      Dim msConnection As New SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)

      Try
        Dim sstrIsActive As String = ""
        ' Example: ActiveRows appends "and (A.IsActive=1)" to the inner WHERE; All, or any value
        ' not listed, appends nothing, so both active and inactive rows come back.
        Select Case IsActive_
          Case ERP_Common.Enums.IsActive.All
            sstrIsActive = ""
          Case ERP_Common.Enums.IsActive.ActiveRows
            sstrIsActive = "and (A.IsActive=1)"
          Case ERP_Common.Enums.IsActive.InActive
            sstrIsActive = "and (A.IsActive=0)"
        End Select
        '================================================
        Dim sSQL As String = ""
        ' LEFT JOIN keeps rows whose InsertedBy or UpdatedBy has no matching SC_UserInfo row,
        ' giving Null in InsertedBy_N or UpdatedBy_N.
        sSQL &= "SELECT A.*" & ControlChars.NewLine
        sSQL &= ",U1.RowName AS InsertedBy_N" & ControlChars.NewLine
        sSQL &= ",U2.RowName AS UpdatedBy_N" & ControlChars.NewLine
        sSQL &= "FROM SL_AccDocPatternType_InvoiceH A " & ControlChars.NewLine
        sSQL &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & ControlChars.NewLine
        sSQL &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & ControlChars.NewLine
        ' Only rows of CurrentCompanyInfo_ are returned, so the caller cannot read other companies
        ' through Where_ alone.
        sSQL &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & ControlChars.NewLine
        sSQL &= sstrIsActive & ControlChars.NewLine
        '======================================================================================
        Dim strSQL As String = ""
        ' Dirty reads are allowed here, so rows written but not yet committed by another
        ' transaction can appear in the result.
        strSQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & ControlChars.NewLine
        strSQL &= "SELECT * FROM " & ControlChars.NewLine
        ' Wrapping the query as derived table Q lets Where_ filter on the computed InsertedBy_N
        ' and UpdatedBy_N columns as well as the table's own.
        strSQL &= "(" & sSQL & ")Q" & ControlChars.NewLine
        strSQL &= "WHERE (1=1) " & ControlChars.NewLine
        ' Where_ is appended as raw SQL after "WHERE (1=1)", so it must be empty or begin with
        ' AND/OR; for example "AND Q.RowName LIKE N'A%'" narrows the result, and "" returns every
        ' row the inner query gives.
        strSQL &= Where_ & ControlChars.NewLine
        strSQL &= "" & ControlChars.NewLine
        msConnection.Open()
        Command_.Connection = msConnection
        Command_.CommandTimeout = 2000
        Command_.CommandType = CommandType.Text
        Command_.CommandText = strSQL
        Command_.Parameters.AddWithValue("@GN_Company_ID", ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID)
        Adapter_.SelectCommand = Command_
        Adapter_.Fill(DSet_)

      Catch SqlExp_ As SqlClient.SqlException
        ERP_Common.PublicVariables.Err_.ErrDesc = SqlExp_.Message
        ERP_Common.PublicVariables.Err_.ErrNumber = Err.Number & "/" & SqlExp_.ErrorCode
        ERP_Common.PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_All"
        Throw
      Catch Exp_ As Exception
        ERP_Common.PublicVariables.Err_.ErrDesc = Err.Description
        ERP_Common.PublicVariables.Err_.ErrNumber = Err.Number
        ERP_Common.PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_All"
        Throw
      Finally
        Command_.Dispose()
        Adapter_.Dispose()
        If msConnection.State = ConnectionState.Open Then msConnection.Close()
      End Try

      Return DSet_.Tables(0)
    End Function
#End Region

#Region "Insert , Update , Delete "
    ''' <summary>
    ''' Inserts one row for the current company and user and returns True only if the command ran
    ''' without an exception.
    ''' </summary>
    Public Function Insert_( _
                           ByVal RowName_ As String _
                           , ByVal RowDesc_ As String _
                           , ByVal UniqueIdentifierValue_ As String) As Boolean
      Dim bRes_ As Boolean = False
      Dim Command_ As New SqlClient.SqlCommand
      Try
        Dim CompanyID_ As Integer = ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID
        Dim UserID_ As Integer = ERP_Common.PublicVariables.CurrentUserInfo_.RowID
        Dim FarsiDate_ As String = WelmeviaLibrary.FarsiDate.strFarsiDate
        Dim FTimeInsert_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()
        '--------------
        Dim CN() As Object = {GN_Company_ID, RowName _
                              , RowDesc _
                              , UniqueIdentifierValue _
                              , InsertedBy _
                              , FDateInsert _
                              , FTimeInsert}
        Dim CV() As Object = {CompanyID_, RowName_ _
                              , RowDesc_ _
                              , UniqueIdentifierValue_ _
                              , UserID_ _
                              , FarsiDate_ _
                              , FTimeInsert_}
        Command_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Insert_Command(TableName_, CN, CV)
        ' Runs on the caller's connection and transaction and does not open, commit or close them.
        Command_.Connection = Connection_
        Command_.Transaction = Transaction_
        Command_.CommandTimeout = 300
        Command_.ExecuteNonQuery()
        ' True means the statement ran, not that a particular row count was affected.
        bRes_ = True

      Catch SqlExp_ As SqlClient.SqlException
        ' Unlike the selects, the exception is not rethrown: the method returns False and the
        ' caller must read Err_ for the reason.
        ERP_Common.PublicVariables.Err_.ErrDesc = SqlExp_.Message
        ERP_Common.PublicVariables.Err_.ErrNumber = Err.Number & "/" & SqlExp_.ErrorCode
        ERP_Common.PublicVariables.Err_.ErrRutine = ClassFullName_ & "Insert_"
      Catch Exp_ As Exception
        ERP_Common.PublicVariables.Err_.ErrDesc = Err.Description
        ERP_Common.PublicVariables.Err_.ErrNumber = Err.Number
        ERP_Common.PublicVariables.Err_.ErrRutine = ClassFullName_ & "Insert_"
      Finally
        Command_.Dispose()
      End Try
      Return bRes_
    End Function

    ''' <summary>
    ''' Updates the named fields of one row and stamps the current user, the date and time strings,
    ''' the server time and the version.
    ''' </summary>
    Public Function Update_( _
                            ByVal RowID_ As Int64 _
                           , ByVal RowName_ As String _
                           , ByVal RowDesc_ As String _
                           , ByVal IsActive_ As Boolean) As Boolean

      Dim bRes_ As Boolean = False
      Dim Command_ As New SqlClient.SqlCommand
      Try
        Dim UserID_ As Integer = ERP_Common.PublicVariables.CurrentUserInfo_.RowID
        Dim FarsiDate_ As String = WelmeviaLibrary.FarsiDate.strFarsiDate
        Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()
        ' These two values are SQL text marked with the <<Sql_Keyword>> prefix rather than plain
        ' data, and are handed to Build_Update_Command in the same CV array as the ordinary
        ' values.
        Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
        Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

        Dim CN() As Object = {RowName _
                              , IsActive _
                              , RowDesc _
                              , UpdatedBy _
                              , FDateUpdate _
                              , FTimeUpdate _
                              , UpdateServerDateTime _
                              , RowUpdateVersion}

        Dim CV() As Object = {RowName_ _
                              , IsActive_ _
                              , RowDesc_ _
                              , UserID_ _
                              , FarsiDate_ _
                              , FTimeUpdate_ _
                              , UpdateServerDateTime_ _
                              , RowUpdateVersion_}
        '------------------------------
        Command_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, CN, CV, "(RowID = @RowID)")
        Command_.Connection = Connection_
        Command_.Transaction = Transaction_
        Command_.CommandTimeout = 300
        ' The parameter is added after the builder returns, to match the "(RowID = @RowID)"
        ' condition text it was given.
        Command_.Parameters.AddWithValue("@RowID", RowID_)
        ' If no row has this RowID, nothing is updated but the method still returns True.
        Command_.ExecuteNonQuery()
        bRes_ = True

      Catch SqlExp_ As SqlClient.SqlException
        ERP_Common.PublicVariables.Err_.ErrDesc = SqlExp_.Message
        ERP_Common.PublicVariables.Err_.ErrNumber = Err.Number & "/" & SqlExp_.ErrorCode
        ERP_Common.PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_"
      Catch Exp_ As Exception
        ERP_Common.PublicVariables.Err_.ErrDesc = Err.Description
        ERP_Common.PublicVariables.Err_.ErrNumber = Err.Number
        ERP_Common.PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_"
      Finally
        Command_.Dispose()
      End Try

      Return bRes_
    End Function

    ''' <summary>
    ''' Deletes by RowID alone; the company ID is not part of the condition.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Int64) As Boolean
      Dim bRes_ As Boolean = False
      Dim Command_ As New SqlClient.SqlCommand
      Try
        Dim CN_() As Object = {RowID}
        Dim CV_() As Object = {RowID_}

        Command_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Delete_Command(TableName_, CN_, CV_)
        Command_.Connection = Connection_
        Command_.Transaction = Transaction_
        Command_.CommandTimeout = 300
        ' As with the other writes, True only means no exception was raised, even if no row
        ' matched.
        Command_.ExecuteNonQuery()
        bRes_ = True

      Catch SqlExp_ As SqlClient.SqlException
        ERP_Common.PublicVariables.Err_.ErrDesc = SqlExp_.Message
        ERP_Common.PublicVariables.Err_.ErrNumber = Err.Number & "/" & SqlExp_.ErrorCode
        ERP_Common.PublicVariables.Err_.ErrRutine = ClassFullName_ & "Delete_"
      Catch Exp_ As Exception
        ERP_Common.PublicVariables.Err_.ErrDesc = Err.Description
        ERP_Common.PublicVariables.Err_.ErrNumber = Err.Number
        ERP_Common.PublicVariables.Err_.ErrRutine = ClassFullName_ & "Delete_"
      Finally
        Command_.Dispose()
      End Try

      Return bRes_
    End Function

#End Region

#Region "IsUnique"
    ''' <summary>
    ''' Returns True when no other row of the current company has this name; for a new row pass a
    ''' RowID that matches no existing row, so nothing is excluded.
    ''' </summary>
    Public Function IsUnique_RowName( _
            ByVal RowName_ As String,
            ByVal RowID_ As Int64) As Boolean

      Dim bRes_ As Boolean = False
      Dim msConnection As New SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
      Dim Command_ As New SqlClient.SqlCommand

      Try
        Dim strSQL As String = ""
        strSQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & ControlChars.NewLine
        strSQL &= "SELECT COUNT(*) " & ControlChars.NewLine
        strSQL &= "FROM SL_AccDocPatternType_InvoiceH A" & ControlChars.NewLine
        strSQL &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & ControlChars.NewLine
        ' The name is compared as given and in the forms returned by GetFarsi and GetArabic, so
        ' two spellings that differ only in how those helpers convert them count as duplicates.
        strSQL &= "AND ((A.RowName = @RowName)" & ControlChars.NewLine
        strSQL &= "OR (A.RowName = @RowName_Farsi)" & ControlChars.NewLine
        strSQL &= "OR (A.RowName = @RowName_Arabic))" & ControlChars.NewLine
        ' Excludes the row being edited; e.g. renaming row 7 to its current name finds only row 7,
        ' which is excluded, so the count is 0 and the result is True.
        strSQL &= "AND (A.RowID <> @RowID)" & ControlChars.NewLine
        strSQL &= "" & ControlChars.NewLine
        msConnection.Open()
        Command_.Connection = msConnection
        Command_.CommandTimeout = 2000
        Command_.CommandType = CommandType.Text
        Command_.CommandText = strSQL
        With Command_
          .Parameters.AddWithValue("@GN_Company_ID", ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID)
          .Parameters.AddWithValue("@RowName", RowName_)
          .Parameters.AddWithValue("@RowName_Farsi", WelmeviaLibrary.WelmeviaValidation.Validating.GetFarsi(RowName_))
          .Parameters.AddWithValue("@RowName_Arabic", WelmeviaLibrary.WelmeviaValidation.Validating.GetArabic(RowName_))
          .Parameters.AddWithValue("@RowID", RowID_)
          ' The scalar count goes through GetNumericValue with 0 as the fallback; only a count of
          ' 0 gives True.
          If CType(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(Command_.ExecuteScalar(), 0), Int64) = 0 Then
            bRes_ = True
          Else
            bRes_ = False
          End If
        End With

      Catch SqlExp_ As SqlClient.SqlException
        ' On any error the exception is logged and swallowed, and the method returns False, which
        ' the caller cannot tell apart from "name already used" without checking Err_.
        ERP_Common.PublicVariables.Err_.ErrDesc = SqlExp_.Message
        ERP_Common.PublicVariables.Err_.ErrNumber = Err.Number & "/" & SqlExp_.ErrorCode
        ERP_Common.PublicVariables.Err_.ErrRutine = ClassFullName_ & "IsUnique_RowName"
      Catch Exp_ As Exception
        ERP_Common.PublicVariables.Err_.ErrDesc = Err.Description
        ERP_Common.PublicVariables.Err_.ErrNumber = Err.Number
        ERP_Common.PublicVariables.Err_.ErrRutine = ClassFullName_ & "IsUnique_RowName"
      Finally
        ' Closes the connection this method opened whether or not the query succeeded.
        Command_ = Nothing
        If msConnection.State = ConnectionState.Open Then
          msConnection.Close()
        End If
      End Try

      Return bRes_
    End Function

#End Region

  End Class
End Namespace
