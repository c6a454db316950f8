Option Explicit On

Imports ERP_Common.PublicVariables
Imports ERP_Common.Enums
Imports System.Data
Imports System.Data.SqlClient
Imports WelmeviaLibrary.WelmeviaSQL
Imports WelmeviaLibrary.Common
Imports WelmeviaLibrary.WelmeviaValidation

Namespace CRM
''' <summary>
''' Provides data access for the CR_LostReason table: column-name constants, write commands that run
''' on a caller-supplied connection and transaction, and reads that open their own short-lived
''' connection from CnString. Every query and insert is scoped to the company in
''' CurrentCompanyInfo_, and writes stamp the user from CurrentUserInfo_. No method lets an
''' exception escape: each catches it, records description, number and routine name in Err_, and
''' returns False, an empty DataTable or a default. CanEdit and CanDelete build on Select_By_RowID
''' and report a missing row through Err_. Transaction and Connection must be set, through the
''' constructor or the properties, before any write method is called.
''' </summary>
Public Class CR_LostReason

  ''' <summary>
  ''' Prefix for Err_.ErrRutine; each catch block appends its own routine name to it.
  ''' </summary>
  Const ClassFullName_ As String = "ERP_DatabaseLayer.CRM.CR_LostReason."

  ''' <summary>
  ''' Used by the SQL_Builder calls and the Select queries, but Get_New_SortIndex and
  ''' IsUnique_RowName spell the table name literally, so renaming the table means changing both
  ''' places.
  ''' </summary>
  Public Const TableName_ As String = "CR_LostReason"

  '!****Begin-Insert:Columns
  Public Const RowID As String = "RowID"
  Public Const GN_Company_ID As String = "GN_Company_ID"
  Public Const RowName As String = "RowName"
  Public Const RowNameEn As String = "RowNameEn"
  Public Const SortIndex As String = "SortIndex"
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
  '!****End
  ' **********************************************************************************
  '                   Transaction & Connection
  ' **********************************************************************************
  Private Transaction_ As SqlTransaction
  ''' <summary>
  ''' Assigned to every write command; the read methods ignore it and run on their own connection
  ''' outside this transaction.
  ''' </summary>
  Public Property Transaction() As SqlTransaction
    Get
      Return Transaction_
    End Get
    Set(ByVal Value As SqlTransaction)
      Transaction_ = Value
    End Set
  End Property
  Private Connection_ As SqlConnection
  ''' <summary>
  ''' Must already be open when a write runs, because SqlCommand.ExecuteNonQuery requires an open
  ''' connection; the class never opens or closes it.
  ''' </summary>
  Public Property Connection() As SqlConnection
    Get
      Return Connection_
    End Get
    Set(ByVal Value As SqlConnection)
      Connection_ = Value
    End Set
  End Property
  ' **********************************************************************************
  '                   Methods
  ' **********************************************************************************
  Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
    ' Both are stored as given; the transaction should belong to this connection, since every
    ' write attaches both to the same command.
    Transaction_ = _Transaction
    Connection_ = _Connection
  End Sub
  ''' <summary>
  ''' Leaves Transaction and Connection as Nothing; reads still work, but writes need both
  ''' properties set first.
  ''' </summary>
  Public Sub New()
  End Sub
  '********************************************************
  '   Insert_
  '********************************************************
  Public Function Insert_( _
                          ByVal RowName_ As String _
                          , ByVal RowNameEn_ As String _
                          , ByVal SortIndex_ As Decimal _
                          , ByVal RowDesc_ As String _
                          , ByVal UniqueIdentifierValue_ As String _
                          ) As Boolean

    ' Starts as False and becomes True only after ExecuteNonQuery returns, so any caught error
    ' leaves the result False.
    Insert_ = False
    ' Created up front so the Finally block always has an object to dispose, even if building the
    ' command fails.
    Dim cmd_ As New SqlClient.SqlCommand
    Try
      ' CInt throws if the current company or user RowID is not convertible; the general catch
      ' then records it and the insert returns False.
      Dim CompanyID_ As Integer = CInt(CurrentCompanyInfo_.RowID)
      Dim UserRowID_ As Integer = CInt(CurrentUserInfo_.RowID)
      ' Insert date and time are strings taken on the client machine; InsertServerDateTime,
      ' IsActive and RowUpdateVersion are not supplied by this insert.
      Dim FDateInsert_ As String = WelmeviaLibrary.FarsiDate.strFarsiDate
      Dim FTimeInsert_ As String = Common.MyFormatTime
      ' Field names and values are matched by position, so a new column must be added at the same
      ' index in both arrays.
      Dim UpdateFields_() As Object = { _
                                      GN_Company_ID _
                                      , RowName _
                                      , RowNameEn _
                                      , SortIndex _
                                      , RowDesc _
                                      , InsertedBy _
                                      , FDateInsert _
                                      , FTimeInsert _
                                      , UniqueIdentifierValue _
                                      }

      Dim UpdateValues_() As Object = { _
                                      CompanyID_ _
                                      , RowName_ _
                                      , RowNameEn_ _
                                      , SortIndex_ _
                                      , RowDesc_ _
                                      , UserRowID_ _
                                      , FDateInsert_ _
                                      , FTimeInsert_ _
                                      , UniqueIdentifierValue_ _
                                      }

      ' The builder returns a new command, which replaces cmd_; connection and transaction are
      ' attached only afterwards.
      cmd_ = SQL_Builder.Build_Insert_Command(TableName_, UpdateFields_, UpdateValues_)
      cmd_.Connection = Connection_
      cmd_.Transaction = Transaction_
      ' The affected-row count is ignored; success means only that no exception was raised.
      cmd_.ExecuteNonQuery()
      Insert_ = True
    Catch Sql_ex As SqlException
      With Err_
        .ErrDesc = Sql_ex.Message
        .ErrNumber = Err.Number & "/" & Sql_ex.ErrorCode
        .ErrRutine = ClassFullName_ & "Insert_"
      End With
    Catch ex As Exception
      With Err_
        .ErrDesc = Err.Description
        .ErrNumber = Err.Number
        .ErrRutine = ClassFullName_ & "Insert_"
      End With
    Finally
      ' Only the command is disposed; the connection and transaction belong to the caller and stay
      ' as they were.
      cmd_.Dispose()
    End Try
  End Function
  '********************************************************
  '   Update_
  '********************************************************
  Public Function Update_( _
                         ByVal RowID_ As Long _
                         , ByVal RowName_ As String _
                         , ByVal RowNameEn_ As String _
                         , ByVal SortIndex_ As Decimal _
                         , ByVal RowDesc_ As String _
                         , ByVal IsActive_ As Boolean _
                         ) As Boolean
    ' Same False-until-executed pattern as Insert_.
    Update_ = False
    Dim cmd_ As New SqlClient.SqlCommand
    Try
      Dim UserRowID_ As Integer = CInt(CurrentUserInfo_.RowID)
      Dim FDateUpdate_ As String = WelmeviaLibrary.FarsiDate.strFarsiDate
      Dim FTimeUpdate_ As String = Common.MyFormatTime
      ' These two values are marked SQL expressions (server clock, and the stored version plus
      ' one) rather than client values; their handling is up to SQL_Builder.
      Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
      Dim UpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "
      ' Unlike Insert_, IsActive is written here, while GN_Company_ID and the insert audit columns
      ' are left alone; RowUpdateVersion moves up by one per call, e.g. 3 becomes 4.
      Dim UpdateFields_() As Object = { _
                                        IsActive _
                                        , RowName _
                                        , RowNameEn _
                                        , SortIndex _
                                        , RowDesc _
                                        , UpdatedBy _
                                        , FDateUpdate _
                                        , FTimeUpdate _
                                        , UpdateServerDateTime _
                                        , RowUpdateVersion _
                                        }

      Dim UpdateValues_() As Object = { _
                                        IsActive_ _
                                        , RowName_ _
                                        , RowNameEn_ _
                                        , SortIndex_ _
                                        , RowDesc_ _
                                        , UserRowID_ _
                                        , FDateUpdate_ _
                                        , FTimeUpdate_ _
                                        , UpdateServerDateTime_ _
                                        , UpdateVersion_ _
                                        }
      ' The WHERE clause filters on RowID alone, with no company or version condition, so the
      ' update applies whatever version the caller last read.
      cmd_ = SQL_Builder.Build_Update_Command(TableName_, UpdateFields_, UpdateValues_, "(" & RowID & " = @" & RowID & ")")
      cmd_.Connection = Connection_
      cmd_.Transaction = Transaction_
      ' Added after the builder, under the name that the RowID constant produces in the WHERE
      ' text; a Long binds as bigint.
      cmd_.Parameters.AddWithValue("@RowID", RowID_)
      ' A RowID that matches no row updates nothing and still returns True.
      cmd_.ExecuteNonQuery()
      Update_ = True
    Catch Sql_ex As SqlException
      With Err_
        .ErrDesc = Sql_ex.Message
        .ErrNumber = Err.Number & "/" & Sql_ex.ErrorCode
        .ErrRutine = ClassFullName_ & "Update_"
      End With
    Catch ex As Exception
      With Err_
        .ErrDesc = Err.Description
        .ErrNumber = Err.Number
        .ErrRutine = ClassFullName_ & "Update_"
      End With
    Finally
      cmd_.Dispose()
    End Try
  End Function
  ''' <summary>
  ''' Writes SortIndex only; audit columns and RowUpdateVersion are not touched, so reordering
  ''' leaves no update trail.
  ''' </summary>
  Public Function Update_SortIndex( _
                       ByVal RowID_ As Long _
                       , ByVal SortIndex_ As Decimal _
                       ) As Boolean

    Update_SortIndex = False
    Dim cmd_ As New SqlClient.SqlCommand
    Try
      Dim UpdateFields_() As Object = { _
                                      SortIndex _
                                      }

      Dim UpdateValues_() As Object = { _
                                      SortIndex_ _
                                      }
      cmd_ = SQL_Builder.Build_Update_Command(TableName_, UpdateFields_, UpdateValues_, "(" & RowID & " = @" & RowID & ")")
      cmd_.Connection = Connection_
      cmd_.Transaction = Transaction_
      cmd_.Parameters.AddWithValue("@RowID", RowID_)
      cmd_.ExecuteNonQuery()
      Update_SortIndex = True
    Catch Sql_ex As SqlException
      With Err_
        .ErrDesc = Sql_ex.Message
        .ErrNumber = Err.Number & "/" & Sql_ex.ErrorCode
        .ErrRutine = ClassFullName_ & "Update_SortIndex"
      End With
    Catch ex As Exception
      With Err_
        .ErrDesc = Err.Description
        .ErrNumber = Err.Number
        .ErrRutine = ClassFullName_ & "Update_SortIndex"
      End With
    Finally
      cmd_.Dispose()
    End Try

  End Function
  '********************************************************
  '   Delete_
  '********************************************************
  Public Function Delete_(ByVal RowID_ As Long) As Boolean

    ' Here the key goes to the builder inside the field/value arrays instead of being bound as a
    ' parameter afterwards, as the updates do.
    Delete_ = False
    Dim cmd_ As New SqlClient.SqlCommand
    Try
      Dim UpdateFields_() As Object = { _
                                      RowID _
                                      }

      Dim UpdateValues_() As Object = { _
                                      RowID_ _
                                      }

      cmd_ = SQL_Builder.Build_Delete_Command(TableName_, UpdateFields_, UpdateValues_)
      cmd_.Connection = Connection_
      cmd_.Transaction = Transaction_
      ' As with updates, a RowID with no matching row still returns True.
      cmd_.ExecuteNonQuery()

      Delete_ = True
    Catch sqlex_ As SqlException
      With Err_
        .ErrDesc = sqlex_.Message
        .ErrNumber = Err.Number & "/" & sqlex_.ErrorCode
        .ErrRutine = ClassFullName_ & "Delete_"
      End With
    Catch ex As Exception
      With Err_
        .ErrDesc = Err.Description
        .ErrNumber = Err.Number
        .ErrRutine = ClassFullName_ & "Delete_"
      End With
    Finally
      cmd_.Dispose()
    End Try
  End Function
  '********************************************************
  '   Select By
  '********************************************************
  Public Function Select_By_RowID( _
                                  ByVal RowID_ As Long _
                                  ) As DataTable
    ' Opens its own connection from CnString and ignores the Transaction and Connection
    ' properties.
    Dim DS_ As New DataSet
    Dim DA_ As New SqlClient.SqlDataAdapter
    Dim cn As New SqlClient.SqlConnection(CnString)
    Dim cmd_ As New SqlClient.SqlCommand
    Try
      cn.Open()
      ' The condition text uses the @RowID placeholder, which is bound on the following lines.
      cmd_ = SQL_Builder.Build_SelectAll_Command(TableName_, RowID & " = @" & RowID & "")
      cmd_.Connection = cn
      cmd_.Parameters.AddWithValue("@RowID", RowID_)

      DA_.SelectCommand = cmd_
      ' If Open or Fill fails, DS_ keeps no tables, which the return logic below handles.
      DA_.Fill(DS_)

    Catch sqlex_ As SqlException
      With Err_
        .ErrDesc = sqlex_.Message
        .ErrNumber = Err.Number & "/" & sqlex_.ErrorCode
        .ErrRutine = ClassFullName_ & "Select_By_RowID"
      End With
    Catch ex As Exception
      With Err_
        .ErrDesc = Err.Description
        .ErrNumber = Err.Number
        .ErrRutine = ClassFullName_ & "Select_By_RowID"
      End With
    Finally
      cmd_.Dispose()
      DA_.Dispose()
      ' Closes only if Open succeeded; a failed Open leaves the connection closed already.
      If cn.State = ConnectionState.Open Then cn.Close()
    End Try
    ' An empty DataTable instead of Nothing lets callers such as CanEdit test Rows.Count without a
    ' null check, though a database error then looks like "no rows".
    If DS_.Tables.Count = 0 Then Return New DataTable
    Return DS_.Tables(0)
  End Function
  '********************************************************
  '   Select All
  '********************************************************
  Public Function Select_All( _
                             ByVal IsActive_ As IsActive, _
                             ByVal Where_ As String, _
                             ByVal SortFileds_ As String _
                             ) As DataTable
    ' Same connection handling as Select_By_RowID; rows are always limited to the current company.
    Dim DS_ As New DataSet
    Dim DA_ As New SqlClient.SqlDataAdapter
    Dim cn As New SqlClient.SqlConnection(CnString)
    Dim cmd_ As New SqlClient.SqlCommand
    Try
      Dim Str_IsActive_ As String = ""
      ' All adds no filter; an enum value outside the three cases also adds none.
      Select Case IsActive_
        Case ERP_Common.Enums.IsActive.All
          Str_IsActive_ = ""
        Case ERP_Common.Enums.IsActive.Yes
          Str_IsActive_ = "and (A.IsActive=1)"
        Case ERP_Common.Enums.IsActive.No
          Str_IsActive_ = "and (A.IsActive=0)"
      End Select

      Dim strSQL_1_ As String = ""
      ' The user table is joined twice to show the names of the inserting and updating users; LEFT
      ' JOIN keeps rows whose user ids have no match, with null names.
      strSQL_1_ += "SELECT A.*" & vbCrLf
      strSQL_1_ += ",U1.RowName AS InsertedBy_N" & vbCrLf
      strSQL_1_ += ",U2.RowName AS UpdatedBy_N" & vbCrLf
      strSQL_1_ += "FROM " & TableName_ & " A " & vbCrLf
      strSQL_1_ += "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
      strSQL_1_ += "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
      ' (1=1) lets every later condition, including the IsActive text, begin with AND.
      strSQL_1_ += "WHERE (1=1)" & vbCrLf
      strSQL_1_ += "AND (A.GN_Company_ID = @" & GN_Company_ID & ")" & vbCrLf
      strSQL_1_ += Str_IsActive_ & vbCrLf
      Dim sqlStr_ As String = ""
      ' Runs first in the batch on this private connection, so the whole query reads with READ
      ' UNCOMMITTED and may return rows other transactions have not committed.
      sqlStr_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
      sqlStr_ += "SELECT * FROM " & vbCrLf
      ' The inner query becomes derived table Q, so Where_ and the sort text can refer to the
      ' aliases InsertedBy_N and UpdatedBy_N directly.
      sqlStr_ += "(" & strSQL_1_ & ")Q" & vbCrLf
      sqlStr_ += "WHERE (1=1) " & vbCrLf
      ' Where_ is spliced in as raw SQL and must begin with AND, e.g. "AND (SortIndex > 5)"; an
      ' empty string adds nothing.
      sqlStr_ += Where_ & vbCrLf
      ' SortFileds_ must not be Nothing: Trim would throw, the catch would record it, and an empty
      ' table would come back.
      If SortFileds_.Trim.Length > 0 Then
        sqlStr_ += "ORDER BY " & SortFileds_ & vbCrLf
      Else
        sqlStr_ += "ORDER BY SortIndex ASC" & vbCrLf
      End If
      sqlStr_ += vbCrLf
      cn.Open()
      cmd_.Connection = cn
      cmd_.CommandType = System.Data.CommandType.Text
      cmd_.CommandText = sqlStr_
      ' Binds the placeholder built from the GN_Company_ID constant in the inner query.
      cmd_.Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
      DA_.SelectCommand = cmd_
      DA_.Fill(DS_)
    Catch sqlex_ As SqlException
      With Err_
        .ErrDesc = sqlex_.Message
        .ErrNumber = Err.Number & "/" & sqlex_.ErrorCode
        .ErrRutine = ClassFullName_ & "Select_All"
      End With
    Catch ex As Exception
      With Err_
        .ErrDesc = Err.Description
        .ErrNumber = Err.Number
        .ErrRutine = ClassFullName_ & "Select_All"
      End With
    Finally
      cmd_.Dispose()
      DA_.Dispose()
      If cn.State = ConnectionState.Open Then cn.Close()
    End Try
    If DS_.Tables.Count = 0 Then Return New DataTable
    Return DS_.Tables(0)
  End Function
  '********************************************************
  '   Select RowIDs
  '********************************************************
  Public Function Select_RowIDsFor_RenumberSortIndex( _
                                                     ByVal IsActive_ As IsActive, _
                                                     ByVal Where_ As String, _
                                                     ByVal SortFileds_ As String) As DataTable
    ' Same filter pipeline as Select_All, but Q exposes only RowID and SortIndex, so Where_ and
    ' SortFileds_ may refer to just those two columns.
    Dim DS_ As New DataSet
    Dim DA_ As New SqlClient.SqlDataAdapter
    Dim cn As New SqlClient.SqlConnection(CnString)
    Dim cmd_ As New SqlClient.SqlCommand
    Try
      Dim Str_IsActive_ As String = ""
      Select Case IsActive_
        Case ERP_Common.Enums.IsActive.All
          Str_IsActive_ = ""
        Case ERP_Common.Enums.IsActive.Yes
          Str_IsActive_ = "and (A.IsActive=1)"
        Case ERP_Common.Enums.IsActive.No
          Str_IsActive_ = "and (A.IsActive=0)"
      End Select

      Dim strSQL_1_ As String = ""
      ' The user joins below add no selected columns; only the two key columns reach the result.
      strSQL_1_ += "SELECT A.RowID, A.SortIndex " & vbCrLf
      strSQL_1_ += "FROM " & TableName_ & " A " & vbCrLf
      strSQL_1_ += "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
      strSQL_1_ += "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
      strSQL_1_ += "WHERE (1=1)" & vbCrLf
      strSQL_1_ += "AND (A.GN_Company_ID = @" & GN_Company_ID & ")" & vbCrLf
      strSQL_1_ += Str_IsActive_ & vbCrLf
      Dim sqlStr_ As String = ""
      sqlStr_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
      sqlStr_ += "SELECT * FROM " & vbCrLf
      sqlStr_ += "(" & strSQL_1_ & ")Q" & vbCrLf
      sqlStr_ += "WHERE (1=1) " & vbCrLf
      ' Same raw-SQL rule as in Select_All: the text must begin with AND or be empty.
      sqlStr_ += Where_ & vbCrLf
      If SortFileds_.Trim.Length > 0 Then
        sqlStr_ += "ORDER BY " & SortFileds_ & vbCrLf
      Else
        sqlStr_ += "ORDER BY SortIndex ASC" & vbCrLf
      End If
      sqlStr_ += vbCrLf
      cn.Open()
      cmd_.Connection = cn
      cmd_.CommandType = System.Data.CommandType.Text
      cmd_.CommandText = sqlStr_
      cmd_.Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
      DA_.SelectCommand = cmd_
      DA_.Fill(DS_)
    Catch sqlex_ As SqlException
      With Err_
        .ErrDesc = sqlex_.Message
        .ErrNumber = Err.Number & "/" & sqlex_.ErrorCode
        .ErrRutine = ClassFullName_ & "Select_RowIDs"
      End With
    Catch ex As Exception
      With Err_
        .ErrDesc = Err.Description
        .ErrNumber = Err.Number
        .ErrRutine = ClassFullName_ & "Select_RowIDs"
      End With
    Finally
      cmd_.Dispose()
      DA_.Dispose()
      If cn.State = ConnectionState.Open Then cn.Close()
    End Try
    If DS_.Tables.Count = 0 Then Return New DataTable
    Return DS_.Tables(0)
  End Function
  '********************************************************
  '   Get New SortIndex
  '********************************************************
  Public Function Get_New_SortIndex() As Decimal
    ' Starts at 1, which is what the method returns if the query fails.
    Dim Res_ As Long = 1
    Dim cn As New SqlClient.SqlConnection(CnString)
    Dim cmd_ As New SqlClient.SqlCommand
    Try
      Dim strSQL_1_ As String

      strSQL_1_ = ""
      strSQL_1_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf

      ' No rows for the company gives 0 + 1 = 1; a highest SortIndex of 7 gives 8. Inactive rows
      ' count too, since IsActive is not filtered.
      strSQL_1_ += "SELECT ISNULL(MAX(A.SortIndex),0) + 1" & vbCrLf
      strSQL_1_ += "FROM CR_LostReason A" & vbCrLf
      strSQL_1_ += "WHERE (A.GN_Company_ID = @" & GN_Company_ID & ")" & vbCrLf

      strSQL_1_ += vbCrLf
      cn.Open()
      cmd_.Connection = cn
      cmd_.CommandType = System.Data.CommandType.Text
      cmd_.CommandText = strSQL_1_
      cmd_.Parameters.AddWithValue("@" & GN_Company_ID, CurrentCompanyInfo_.RowID)

      Dim Scalar_ As Object = cmd_.ExecuteScalar
      ' Decimal.One is passed as the fallback; CLng rounds halves to even, so a sum of 3.5 becomes
      ' 4 and 4.5 also becomes 4.
      Res_ = CLng(Validating.GetNumericValue(Scalar_, Decimal.One))
    Catch sqlex_ As SqlException
      With Err_
        .ErrDesc = sqlex_.Message
        .ErrNumber = Err.Number & "/" & sqlex_.ErrorCode
        .ErrRutine = ClassFullName_ & "Get_New_SortIndex"
      End With
    Catch ex As Exception
      With Err_
        .ErrDesc = Err.Description
        .ErrNumber = Err.Number
        .ErrRutine = ClassFullName_ & "Get_New_SortIndex"
      End With
    Finally
      cmd_ = Nothing
      ' Closes the private connection; nothing here writes through the caller's transaction.
      If cn.State = ConnectionState.Open Then cn.Close()
    End Try
    Return Res_
  End Function
  '********************************************************
  '   Is Unique RowName
  '********************************************************
  Public Function IsUnique_RowName( _
                                ByVal RowName_ As String, _
                                ByVal RowID_ As Long) As Boolean
    ' Counts other rows of the current company whose RowName equals the given name or its Farsi or
    ' Arabic form; RowID_ excludes the row being edited, so for a new row pass an id no row has.
    Dim Res_ As Long = 0
    ' Stays False on any error, so a failed check reads as "not unique".
    IsUnique_RowName = False
    Dim cn As New SqlClient.SqlConnection(CnString)
    Dim cmd_ As New SqlClient.SqlCommand
    Try
      Dim strSQL_1_ As String

      strSQL_1_ = ""
      strSQL_1_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf

      strSQL_1_ += "SELECT COUNT(*) " & vbCrLf
      strSQL_1_ += "FROM CR_LostReason A" & vbCrLf
      strSQL_1_ += "WHERE (A.GN_Company_ID = @" & GN_Company_ID & ")" & vbCrLf
      ' The three name matches sit in one parenthesised OR group, so the company and RowID
      ' conditions apply to all of them.
      strSQL_1_ += "AND ((A." & RowName & " = @" & RowName & ")" & vbCrLf
      strSQL_1_ += "OR (A." & RowName & " = @" & RowName & "_Farsi" & ")" & vbCrLf
      strSQL_1_ += "OR (A." & RowName & " = @" & RowName & "_Arabic" & "))" & vbCrLf
      strSQL_1_ += "AND (A." & RowID & " <> @" & RowID & ")" & vbCrLf
      strSQL_1_ += vbCrLf
      cn.Open()
      cmd_.Connection = cn
      ' CommandTimeout is in seconds, so this query may run for up to 2000 seconds.
      cmd_.CommandTimeout = 2000
      cmd_.CommandType = System.Data.CommandType.Text
      cmd_.CommandText = strSQL_1_
      With cmd_
        .Parameters.AddWithValue("@" & GN_Company_ID, CurrentCompanyInfo_.RowID)
        .Parameters.AddWithValue("@" & RowName, RowName_)
        ' Extra parameters hold the forms returned by Validating.GetFarsi and
        ' Validating.GetArabic, compared in the OR group above.
        .Parameters.AddWithValue("@" & RowName & "_Farsi", Validating.GetFarsi(RowName_))
        .Parameters.AddWithValue("@" & RowName & "_Arabic", Validating.GetArabic(RowName_))
        .Parameters.AddWithValue("@" & RowID, RowID_)
        Dim Scalar_ As Object = .ExecuteScalar
        Res_ = CLng(Validating.GetNumericValue(Scalar_, Decimal.Zero))
        ' A count of 0 means unique; e.g. one other row of the company with the same name gives 1
        ' and the result False.
        If Res_ = 0 Then
          IsUnique_RowName = True
        Else
          IsUnique_RowName = False
        End If
      End With
    Catch sqlex_ As SqlException
      With Err_
        .ErrDesc = sqlex_.Message
        .ErrNumber = Err.Number & "/" & sqlex_.ErrorCode
        .ErrRutine = ClassFullName_ & "IsUnique_RowName"
      End With
    Catch ex As Exception
      With Err_
        .ErrDesc = Err.Description
        .ErrNumber = Err.Number
        .ErrRutine = ClassFullName_ & "IsUnique_RowName"
      End With
    Finally
      cmd_ = Nothing
      If cn.State = ConnectionState.Open Then cn.Close()
    End Try
    Return IsUnique_RowName
  End Function
  '********************************************************
  '   Can Edit
  '********************************************************
  Public Function CanEdit( _
                         ByVal RowID_ As Long, _
                         ByVal IsShowErrMsg_ As Boolean _
                         ) As Boolean

    ' Clearing Err_ first keeps an earlier, unrelated error from being shown or read as this
    ' check's reason.
    CanEdit = False
    Err_.ClearErr()

    ' A database error inside Select_By_RowID also returns an empty table, and its message is then
    ' overwritten by the not-found text.
    Dim dt_ As DataTable = Me.Select_By_RowID(RowID_)
    If dt_.Rows.Count = 0 Then
      ' Sets a not-found message; the caller reads it from Err_ when the dialog is suppressed.
      Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
    Else
      CanEdit = True
    End If

    ' The message is displayed only on request; otherwise the caller reads Err_.
    If CanEdit = False And IsShowErrMsg_ = True Then
      Err_.MsgErr()
    End If
  End Function
  '********************************************************
  '   Can Delete
  '********************************************************
  Public Function CanDelete( _
                         ByVal RowID_ As Long, _
                         ByVal IsShowErrMsg_ As Boolean _
                         ) As Boolean

    ' Same existence-only check as CanEdit; no other condition for deletion is tested here.
    CanDelete = False
    Err_.ClearErr()

    ' Any error in the read is reported the same way as a missing row.
    Dim dt_ As DataTable = Me.Select_By_RowID(RowID_)
    If dt_.Rows.Count = 0 Then
      Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
    Else
      CanDelete = True
    End If

    ' As in CanEdit, the dialog appears only when IsShowErrMsg_ is True.
    If CanDelete = False And IsShowErrMsg_ = True Then
      Err_.MsgErr()
    End If
  End Function

End Class
End Namespace
