Imports System.Data.SqlClient
Imports WelmeviaLibrary.FarsiDate
Imports WelmeviaLibrary.Common
Imports WelmeviaLibrary.WelmeviaValidation
Imports ERP_Common


Namespace Accounting
''' <summary>
''' Reads and writes the AC_AcceptDocH table, which holds acceptance rows for an AC_DocH header,
''' each row at one AC_AcceptDocLevel. Insert_, Delete_ and Update_AC_DocH_AC_AcceptDocHRowID_Last
''' run on the caller's Connection_ and Transaction_, so they commit or roll back with the caller's
''' other work. The read methods each open and close their own connection from
''' PublicVariables.CnString. Every query is limited to the current company from PublicVariables,
''' and all but Is_Accepted_To_LastLevel also to the current financial year.
''' Update_AC_DocH_AC_AcceptDocHRowID_Last uses Get_MAX_RowID and Get_COUNT_RowID to point the
''' header at its newest acceptance row. Exceptions inside each Try block are stored in
''' PublicVariables.Err_, and the caller sees False, -1 or an empty table instead.
''' </summary>
Public Class AC_AcceptDocH
  ''' <summary>
  ''' Methods that do not spell out their own routine name write this prefix into Err_.ErrRutine.
  ''' </summary>
  Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Accounting.AC_AcceptDocH."
  ''' <summary>
  ''' The column-name constants below are passed as field lists to the SQL_Builder helpers; the
  ''' handwritten queries spell the names out instead.
  ''' </summary>
  Public Const TableName_ As String = "AC_AcceptDocH"
  Public Const RowID As String = "RowID"
  Public Const GN_Company_ID As String = "GN_Company_ID"
  Public Const AC_FinancialYear_ID As String = "AC_FinancialYear_ID"
  Public Const AC_DocH_ID As String = "AC_DocH_ID"
  Public Const AC_AcceptDocLevel_ID As String = "AC_AcceptDocLevel_ID"
  Public Const SC_UserInfo_ID As String = "SC_UserInfo_ID"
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

#Region "Methods"
  ''' <summary>
  ''' Only the three write methods use these two fields, and they assign them to the command
  ''' unchanged, so Connection_ must already be open when a write runs; the read methods ignore
  ''' both.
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
  ''' Use this constructor, or set both properties, before calling Insert_, Delete_ or
  ''' Update_AC_DocH_AC_AcceptDocHRowID_Last.
  ''' </summary>
  Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
    Transaction_ = _Transaction
    Connection_ = _Connection
  End Sub

  ''' <summary>
  ''' Leaves Connection_ and Transaction_ as Nothing, which is enough for the read methods only.
  ''' </summary>
  Public Sub New()
  End Sub

  ''' <summary>
  ''' Company, financial year and user come from PublicVariables, and the insert date and time come
  ''' from strFarsiDate and MyFormatTime. RowID and the update columns are not supplied, so the
  ''' table decides their values. Returns True only when the insert affects at least one row.
  ''' </summary>
  Public Function Insert_(ByVal AC_DocH_ID_ As Int64, ByVal AC_AcceptDocLevel_ID_ As Int32, ByVal RowDesc_ As String, ByVal UniqueIdentifierValue_ As String) As Boolean
    Insert_ = False
    Dim Command_ As SqlClient.SqlCommand = Nothing
    Try
      Dim GN_Company_ID_ As Int32 = PublicVariables.CurrentCompanyInfo_.RowID
      Dim AC_FinancialYear_ID_ As Int32 = PublicVariables.CurrentFinancialYearInfo_.RowID
      Dim SC_UserInfo_ID_ As Int32 = PublicVariables.CurrentUserInfo_.RowID
      Dim FDateInsert_ As String = WelmeviaLibrary.FarsiDate.strFarsiDate
      Dim FTimeInsert_ As String = MyFormatTime()
      Dim InsertedBy_ As Int32 = PublicVariables.CurrentUserInfo_.RowID

      ' The field and value arrays pair up by position, ten and ten. InsertedBy and SC_UserInfo_ID
      ' both receive the current user's RowID, so the order of those two values does not change
      ' what is stored.
      Dim ParametersFields_() As Object = {GN_Company_ID, AC_FinancialYear_ID, AC_DocH_ID, AC_AcceptDocLevel_ID, SC_UserInfo_ID, RowDesc, InsertedBy, FDateInsert, FTimeInsert, UniqueIdentifierValue}
      Dim ParametersValues_() As Object = {GN_Company_ID_, AC_FinancialYear_ID_, AC_DocH_ID_, AC_AcceptDocLevel_ID_, InsertedBy_, RowDesc_, SC_UserInfo_ID_, FDateInsert_, FTimeInsert_, UniqueIdentifierValue_}

      ' If the builder throws, Command_ stays Nothing, which is why the Finally block checks it
      ' before disposing.
      Command_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Insert_Command(TableName_, ParametersFields_, ParametersValues_)
      Command_.Connection = Connection_
      Command_.Transaction = Transaction_

      ' A statement that affects zero rows leaves the result False and records nothing in Err_.
      If Command_.ExecuteNonQuery() > 0 Then
        Insert_ = True
      End If

    Catch Ex As SqlException
      ' The exception is not rethrown. Its message and number replace whatever Err_ held before,
      ' so callers must check the Boolean result and then read Err_.
      With PublicVariables.Err_
        .ErrDesc = Ex.Message
        .ErrNumber = Err.Number & "/" & Ex.ErrorCode
        .ErrRutine = "ERP_DatabaseLayer.Accounting.AC_AcceptDocH.Insert_"
      End With
    Catch Ex As Exception
      With PublicVariables.Err_
        .ErrDesc = Err.Description
        .ErrNumber = Err.Number
        .ErrRutine = "ERP_DatabaseLayer.Accounting.AC_AcceptDocH.Insert_"
      End With
    Finally
      If Command_ IsNot Nothing Then Command_.Dispose()
    End Try

  End Function

  ''' <summary>
  ''' Deletes one row by primary key inside the caller's transaction. An unknown RowID_ affects no
  ''' rows, so it returns False and leaves Err_ unchanged.
  ''' </summary>
  Public Function Delete_(ByVal RowID_ As Int64) As Boolean
    Delete_ = False
    Dim Command_ As New SqlClient.SqlCommand
    Try
      Dim ParametersFields_() As Object = {RowID}
      Dim ParametersValues_() As Object = {RowID_}

      Command_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Delete_Command(TableName_, ParametersFields_, ParametersValues_)
      Command_.Connection = Connection_
      Command_.Transaction = Transaction_

      If Command_.ExecuteNonQuery() > 0 Then
        Delete_ = True
      End If

    Catch Ex As SqlException
      With PublicVariables.Err_
        .ErrDesc = Ex.Message
        .ErrNumber = Err.Number & "/" & Ex.ErrorCode
        .ErrRutine = ClassFullName_
      End With
    Catch Ex As Exception
      With PublicVariables.Err_
        .ErrDesc = Err.Description
        .ErrNumber = Err.Number
        .ErrRutine = ClassFullName_
      End With
    Finally
      Command_.Dispose()
    End Try

  End Function

  ''' <summary>
  ''' Sets AC_DocH.AC_AcceptDocHRowID_Last to the highest acceptance RowID for the header, or to
  ''' NULL when the header has none. For example, if rows 5 and 9 belong to header 12, the column
  ''' becomes 9; after both are deleted it becomes NULL.
  ''' </summary>
  Public Function Update_AC_DocH_AC_AcceptDocHRowID_Last(ByVal AC_DocH_ID_ As Int64) As Boolean
    Update_AC_DocH_AC_AcceptDocHRowID_Last = False
    Dim Command_ As New SqlClient.SqlCommand
    Try
      Dim Value_ As Object = Get_MAX_RowID(AC_DocH_ID_)
      ' The value -1 means either no rows or a failed MAX query, and the count tells them apart. A
      ' count of 0 writes NULL. Any other count, including -1 from a failed count, exits with
      ' False and writes nothing.
      If Value_ = -1 Then
        If Get_COUNT_RowID(AC_DocH_ID_) <> 0 Then
          Exit Function
        End If
        Value_ = DBNull.Value
      End If

      Dim UpdateParamsFields() As Object = {"AC_AcceptDocHRowID_Last"}
      Dim UpdateParamsValues() As Object = {Value_}

      ' The builder produces the SET clause from the arrays, but the @RowID used in the WHERE text
      ' must be added by hand below.
      Command_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Update_Command("AC_DocH", UpdateParamsFields, UpdateParamsValues, "(RowID = @RowID)")
      Command_.Connection = Connection_
      Command_.Transaction = Transaction_

      Command_.Parameters.AddWithValue("@RowID", AC_DocH_ID_)

      ' The affected-row count is ignored here, so True is returned even when no AC_DocH row has
      ' that RowID.
      Command_.ExecuteNonQuery()
      Update_AC_DocH_AC_AcceptDocHRowID_Last = True

    Catch Ex As SqlException
      With PublicVariables.Err_
        .ErrDesc = Ex.Message
        .ErrNumber = Err.Number & "/" & Ex.ErrorCode
        .ErrRutine = "ERP_DatabaseLayer.Accounting.AC_AcceptDocH.Update_AC_DocH_AC_AcceptDocHRowID_Last"
      End With
    Catch Ex As Exception
      With PublicVariables.Err_
        .ErrDesc = Err.Description
        .ErrNumber = Err.Number
        .ErrRutine = "ERP_DatabaseLayer.Accounting.AC_AcceptDocH.Update_AC_DocH_AC_AcceptDocHRowID_Last"
      End With
    Finally
      Command_.Dispose()
    End Try

  End Function

  ''' <summary>
  ''' Runs on its own connection, not the caller's transaction, and filters only by RowID, with no
  ''' company or year condition.
  ''' </summary>
  Public Function Select_By_RowID(ByVal RowID_ As Int64) As DataTable
    Dim Ds_ As New DataSet
    Dim Da_ As New SqlDataAdapter
    Dim Cn_ As New SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
    Dim Command_ As New SqlClient.SqlCommand
    Try
      Cn_.Open()
      Command_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
      Command_.Connection = Cn_
      Command_.Parameters.AddWithValue("@RowID", RowID_)
      Da_.SelectCommand = Command_
      Da_.Fill(Ds_)

    Catch Ex As SqlException
      With PublicVariables.Err_
        .ErrDesc = Ex.Message
        .ErrNumber = Err.Number & "/" & Ex.ErrorCode
        .ErrRutine = ClassFullName_
      End With
    Catch Ex As Exception
      With PublicVariables.Err_
        .ErrDesc = Err.Description
        .ErrNumber = Err.Number
        .ErrRutine = ClassFullName_
      End With
    Finally
      Command_.Dispose()
      Da_.Dispose()
      If Cn_.State = ConnectionState.Open Then
        Cn_.Close()
      End If
    End Try

    ' The caller always gets a DataTable. When Fill never ran, the table is empty and has no
    ' columns.
    If Ds_.Tables.Count = 0 Then Ds_.Tables.Add()
    Select_By_RowID = Ds_.Tables(0)
  End Function

  ''' <summary>
  ''' Finds the highest acceptance RowID for one header within the current company and year, and
  ''' returns -1 when there is none or the query fails.
  ''' </summary>
  Public Function Get_MAX_RowID(ByVal AC_DocH_ID_ As Int64) As Int64
    Get_MAX_RowID = -1
    Dim Cn_ As New SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
    Dim Command_ As New SqlClient.SqlCommand
    Try
      Dim Sql_ As String = ""

      ' READ UNCOMMITTED on this separate connection means rows written through a still-open
      ' Transaction_ are counted, and this query is not blocked by that transaction's locks.
      Sql_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
      Sql_ += "SELECT MAX(A.RowID) " & vbCrLf
      Sql_ += "FROM AC_AcceptDocH A" & vbCrLf
      Sql_ += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
      Sql_ += "AND (A.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbCrLf
      Sql_ += "AND (A.AC_DocH_ID = @AC_DocH_ID)" & vbCrLf
      Sql_ += "" & vbCrLf

      Cn_.Open()
      With Command_
        .Connection = Cn_
        .CommandType = CommandType.Text
        .CommandText = Sql_

        With .Parameters
          .AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
          .AddWithValue("@AC_FinancialYear_ID", PublicVariables.CurrentFinancialYearInfo_.RowID)
          .AddWithValue("@AC_DocH_ID", AC_DocH_ID_)
        End With

        ' Passing -1 as the default keeps -1 as the "nothing found" value that
        ' Update_AC_DocH_AC_AcceptDocHRowID_Last tests for.
        Get_MAX_RowID = Validating.GetNumericValue(.ExecuteScalar, -1)
      End With

    Catch Ex As SqlException
      With PublicVariables.Err_
        .ErrDesc = Ex.Message
        .ErrNumber = Err.Number & "/" & Ex.ErrorCode
        .ErrRutine = ClassFullName_
      End With
    Catch Ex As Exception
      With PublicVariables.Err_
        .ErrDesc = Err.Description
        .ErrNumber = Err.Number
        .ErrRutine = ClassFullName_
      End With
    Finally
      ' The command is released here but not disposed; the connection is closed only if Open
      ' succeeded.
      Command_ = Nothing
      If Cn_.State = ConnectionState.Open Then
        Cn_.Close()
      End If
    End Try

  End Function

  ''' <summary>
  ''' Returns the header's acceptance rows together with the level name and user name, and applies
  ''' an extra filter from the caller.
  ''' </summary>
  Public Function Select_All(ByVal AC_DocH_ID_ As Int64, ByVal Where_ As String) As DataTable
    Dim Ds_ As New DataSet
    Dim Da_ As New SqlDataAdapter
    Dim Cn_ As New SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
    Dim Command_ As New SqlClient.SqlCommand
    Try
      Dim S_ As String = ""

      S_ += "SELECT A.*" & vbCrLf
      S_ += ",ADL.RowName AS AC_AcceptDocLevel_N" & vbCrLf
      S_ += ",UI.RowName AS SC_UserInfo_N" & vbCrLf
      S_ += "FROM AC_AcceptDocH A" & vbCrLf
      ' LEFT JOINs keep acceptance rows whose level or user row no longer matches; in that case
      ' AC_AcceptDocLevel_N or SC_UserInfo_N is NULL.
      S_ += "LEFT JOIN AC_AcceptDocLevel ADL ON A.AC_AcceptDocLevel_ID = ADL.RowID" & vbCrLf
      S_ += "LEFT JOIN SC_UserInfo UI ON A.SC_UserInfo_ID = UI.RowID" & vbCrLf
      S_ += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
      S_ += "AND (A.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbCrLf
      S_ += "AND (A.AC_DocH_ID = @AC_DocH_ID)" & vbCrLf
      S_ += "" & vbCrLf

      Dim Sql_ As String = ""

      Sql_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
      Sql_ += "SELECT * FROM " & vbCrLf
      ' Wrapping the query as derived table Q lets Where_ and ORDER BY use the alias columns
      ' AC_AcceptDocLevel_N and SC_UserInfo_N as well as the table's own columns.
      Sql_ += "(" & S_ & ")Q" & vbCrLf
      Sql_ += "WHERE (1=1) " & vbCrLf
      ' Where_ is inserted as raw text after WHERE (1=1), so it must be empty or start with AND,
      ' for example " AND SC_UserInfo_ID = 3". An empty string adds no filter.
      Sql_ += Where_ & vbCrLf
      ' Sorting by ascending RowID makes the last row carry the same RowID that Get_MAX_RowID
      ' returns for this header.
      Sql_ += "ORDER BY RowID ASC  " & vbCrLf
      Sql_ += "" & vbCrLf

      Cn_.Open()
      With Command_
        .Connection = Cn_
        .CommandType = CommandType.Text
        .CommandText = Sql_

        With .Parameters
          .AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
          .AddWithValue("@AC_FinancialYear_ID", PublicVariables.CurrentFinancialYearInfo_.RowID)
          .AddWithValue("@AC_DocH_ID", AC_DocH_ID_)
        End With

        Da_.SelectCommand = Command_
        Da_.Fill(Ds_)
      End With

    Catch Ex As SqlException
      With PublicVariables.Err_
        .ErrDesc = Ex.Message
        .ErrNumber = Err.Number & "/" & Ex.ErrorCode
        .ErrRutine = ClassFullName_
      End With
    Catch Ex As Exception
      With PublicVariables.Err_
        .ErrDesc = Err.Description
        .ErrNumber = Err.Number
        .ErrRutine = ClassFullName_
      End With
    Finally
      Command_.Dispose()
      Da_.Dispose()
      If Cn_.State = ConnectionState.Open Then
        Cn_.Close()
      End If
    End Try

    If Ds_.Tables.Count = 0 Then Ds_.Tables.Add()
    Select_All = Ds_.Tables(0)
  End Function

  ''' <summary>
  ''' Counts acceptance rows for the header in the current company and year. Returns -1 when an
  ''' exception occurs before the scalar is read, and 0 when the scalar gives no number.
  ''' </summary>
  Public Function Get_COUNT_RowID(ByVal AC_DocH_ID_ As Int64) As Int32
    Get_COUNT_RowID = -1
    Dim Cn_ As New SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
    Dim Command_ As New SqlClient.SqlCommand
    Try
      Dim Sql_ As String = ""

      Sql_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
      Sql_ += "SELECT COUNT(*) " & vbCrLf
      Sql_ += "FROM AC_AcceptDocH A" & vbCrLf
      Sql_ += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
      Sql_ += "AND (A.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbCrLf
      Sql_ += "AND (A.AC_DocH_ID = @AC_DocH_ID)" & vbCrLf
      Sql_ += "" & vbCrLf

      Cn_.Open()
      With Command_
        .Connection = Cn_
        .CommandType = CommandType.Text
        .CommandText = Sql_

        With .Parameters
          .AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
          .AddWithValue("@AC_FinancialYear_ID", PublicVariables.CurrentFinancialYearInfo_.RowID)
          .AddWithValue("@AC_DocH_ID", AC_DocH_ID_)
        End With

        Get_COUNT_RowID = Validating.GetNumericValue(.ExecuteScalar, 0)
      End With

    Catch Ex As SqlException
      With PublicVariables.Err_
        .ErrDesc = Ex.Message
        .ErrNumber = Err.Number & "/" & Ex.ErrorCode
        .ErrRutine = ClassFullName_
      End With
    Catch Ex As Exception
      With PublicVariables.Err_
        .ErrDesc = Err.Description
        .ErrNumber = Err.Number
        .ErrRutine = ClassFullName_
      End With
    Finally
      Command_ = Nothing
      If Cn_.State = ConnectionState.Open Then
        Cn_.Close()
      End If
    End Try

  End Function

  ''' <summary>
  ''' Returns True when at least one acceptance row exists for the header in the current company and
  ''' year, at any level. The result starts as True, so an exception also leaves True.
  ''' </summary>
  Public Function Is_Accepted(ByVal AC_DocH_ID_ As Int64) As Boolean
    Is_Accepted = True
    Dim Cn_ As New SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
    Dim Command_ As New SqlClient.SqlCommand
    Try
      Dim Sql_ As String = ""

      Sql_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
      Sql_ += "SELECT COUNT(*) " & vbCrLf
      Sql_ += "FROM AC_AcceptDocH A" & vbCrLf
      Sql_ += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
      Sql_ += "AND (A.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbCrLf
      Sql_ += "AND (A.AC_DocH_ID = @AC_DocH_ID)" & vbCrLf
      Sql_ += "" & vbCrLf

      Cn_.Open()
      With Command_
        .Connection = Cn_
        .CommandType = CommandType.Text
        .CommandText = Sql_

        With .Parameters
          .AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
          .AddWithValue("@AC_FinancialYear_ID", PublicVariables.CurrentFinancialYearInfo_.RowID)
          .AddWithValue("@AC_DocH_ID", AC_DocH_ID_)
        End With

        Is_Accepted = (Validating.GetNumericValue(.ExecuteScalar, 0) > 0)
      End With

    Catch Ex As SqlException
      With PublicVariables.Err_
        .ErrDesc = Ex.Message
        .ErrNumber = Err.Number & "/" & Ex.ErrorCode
        .ErrRutine = ClassFullName_
      End With
    Catch Ex As Exception
      With PublicVariables.Err_
        .ErrDesc = Err.Description
        .ErrNumber = Err.Number
        .ErrRutine = ClassFullName_
      End With
    Finally
      Command_ = Nothing
      If Cn_.State = ConnectionState.Open Then
        Cn_.Close()
      End If
    End Try

  End Function

  ''' <summary>
  ''' Returns True only when the header has an acceptance row at the company's highest AcceptLevel.
  ''' The SQL first looks up that level's RowID into a variable and then counts matching rows.
  ''' </summary>
  Public Function Is_Accepted_To_LastLevel(ByVal AC_DocH_ID_ As Int64) As Boolean
    Is_Accepted_To_LastLevel = False
    Dim Cn_ As New SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
    Dim Command_ As New SqlClient.SqlCommand
    Try
      Dim Value_ As String = ""
      ' If several levels share the highest AcceptLevel, the variable keeps only one of their
      ' RowIDs. If the company has no levels, the variable stays NULL, the equality test matches
      ' nothing, and the count is 0.
      Value_ += "DECLARE @AC_AcceptDocLevel_ID AS SMALLINT " & vbCrLf
      Value_ += "SELECT @AC_AcceptDocLevel_ID = A.RowID" & vbCrLf
      Value_ += "FROM AC_AcceptDocLevel A" & vbCrLf
      Value_ += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
      Value_ += "AND (A.AcceptLevel = (SELECT MAX(ADL.AcceptLevel) FROM AC_AcceptDocLevel ADL WHERE (ADL.GN_Company_ID = @GN_Company_ID)))" & vbCrLf
      Value_ += "" & vbCrLf

      Dim Sql_ As String = ""

      Sql_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
      Sql_ += Value_ & vbCrLf
      ' Unlike the other queries, this count has no AC_FinancialYear_ID condition, so it counts
      ' matching rows from every financial year of the company.
      Sql_ += "SELECT COUNT(*) " & vbCrLf
      Sql_ += "FROM AC_AcceptDocH A" & vbCrLf
      Sql_ += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
      Sql_ += "AND (A.AC_DocH_ID = @AC_DocH_ID)" & vbCrLf
      Sql_ += "AND (A.AC_AcceptDocLevel_ID = @AC_AcceptDocLevel_ID)" & vbCrLf
      Sql_ += "" & vbCrLf

      Cn_.Open()
      With Command_
        .Connection = Cn_
        .CommandType = CommandType.Text
        .CommandText = Sql_

        With .Parameters
          .AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
          .AddWithValue("@AC_DocH_ID", AC_DocH_ID_)
        End With

        ' Only a positive count sets True. A zero count or a failed query leaves the initial
        ' False.
        If Validating.GetNumericValue(.ExecuteScalar, 0) > 0 Then
          Is_Accepted_To_LastLevel = True
        End If
      End With


    Catch Ex As SqlException
      With PublicVariables.Err_
        .ErrDesc = Ex.Message
        .ErrNumber = Err.Number & "/" & Ex.ErrorCode
        .ErrRutine = "ERP_DatabaseLayer.Accounting.AC_AcceptDocH.Is_Accepted_To_LastLevel"
      End With
    Catch Ex As Exception
      With PublicVariables.Err_
        .ErrDesc = Err.Description
        .ErrNumber = Err.Number
        .ErrRutine = "ERP_DatabaseLayer.Accounting.AC_AcceptDocH.Is_Accepted_To_LastLevel"
      End With
    Finally
      Command_ = Nothing
      If Cn_.State = ConnectionState.Open Then
        Cn_.Close()
      End If
    End Try

  End Function

#End Region

End Class
End Namespace
