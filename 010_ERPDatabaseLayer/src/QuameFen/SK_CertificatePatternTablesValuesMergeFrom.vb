Imports System.Data.SqlClient
Imports ERP_Common
Imports ERP_Common.PublicVariables
Imports WelmeviaLibrary
Imports WelmeviaLibrary.WelmeviaSQL
Imports WelmeviaLibrary.WelmeviaValidation

Namespace QuameFen
   ''' <summary>
   ''' Data-access class for the SK_CertificatePatternTablesValuesMergeFrom table. Inserts and
   ''' deletes run on a connection and transaction the caller supplies, so they commit or roll back
   ''' with the caller's other work. Selects and Get_ColumnOrder open their own short-lived
   ''' connection from CnString instead, so they do not take part in that transaction.
   ''' </summary>
   Public Class SK_CertificatePatternTablesValuesMergeFrom
#Region "(A) Class-Level Members"
      ''' <summary>
      ''' Prefix written into Err_.ErrRutine by every catch block, so a stored error names this
      ''' class and the method that failed.
      ''' </summary>
      Const ClassFullName_ As String = "ERP_DatabaseLayer.QuameFen.SK_CertificatePatternTablesValuesMergeFrom."
      ''' <summary>
      ''' The table name and the column-name constants below it feed the generic SQL_Builder calls
      ''' in Insert_, Delete_ and Select_By_RowID. Renaming a database column means changing the
      ''' matching constant here.
      ''' </summary>
      Public Const TableName_ As String = "SK_CertificatePatternTablesValuesMergeFrom"
      Public Const RowID As String = "RowID"
      Public Const GN_Company_ID As String = "GN_Company_ID"
      Public Const SK_CertificatePatternTablesValues_ID As String = "SK_CertificatePatternTablesValues_ID"
      Public Const SK_CertificatePatternTablesColumns_ID As String = "SK_CertificatePatternTablesColumns_ID"
      Public Const RowIndex As String = "RowIndex"
      Public Const ColumnIndex As String = "ColumnIndex"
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
      ''' Transaction that Insert_, Delete_ and Delete_By_SK_CertificatePatternTablesValues_ID
      ''' attach to their commands. The select methods never read it.
      ''' </summary>
      Private Transaction_ As SqlTransaction
      Public Property Transaction() As SqlTransaction
         Get
            Return Transaction_
         End Get
         Set(ByVal value As SqlTransaction)
            Transaction_ = value
         End Set
      End Property
      ''' <summary>
      ''' Connection used only by the insert and delete methods. The class never opens or closes it,
      ''' so the caller must open it before calling them and close it afterwards.
      ''' </summary>
      Private Connection_ As SqlConnection
      Public Property Connection() As SqlConnection
         Get
            Return Connection_
         End Get
         Set(ByVal value As SqlConnection)
            Connection_ = value
         End Set
      End Property



#End Region
#Region "(B) Constractors"

      ''' <summary>
      ''' Stores the caller's transaction and connection for later insert and delete calls. The
      ''' transaction should belong to the same connection, because the commands set both.
      ''' </summary>
      Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
         Transaction_ = _Transaction
         Connection_ = _Connection
      End Sub
      ''' <summary>
      ''' Leaves Connection and Transaction empty, which is enough for the select and Can methods.
      ''' Set both properties before any insert or delete call.
      ''' </summary>
      Public Sub New()

      End Sub

#End Region
#Region "(C) Insert & Attach Methods"

      ''' <summary>
      ''' Adds one row stamped with the current company, user, Farsi date and time. It returns True
      ''' only when the insert executes without an exception. On failure it records the error in
      ''' Err_ and returns False instead of throwing, so callers must check the result.
      ''' </summary>
      Public Function Insert_(ByVal SK_CertificatePatternTablesValues_ID_ As Int64 _
                             , ByVal SK_CertificatePatternTablesColumns_ID_ As Int64 _
                             , ByVal RowIndex_ As Int64 _
                             , ByVal ColumnIndex_ As String _
                             , ByVal RowDesc_ As String _
                             , ByVal UniqueIdentifierValue_ As String _
                             ) As Boolean

         Dim Ret As Boolean = False
         Dim Insert_Com As New SqlCommand


         Try
            ' The local names do not match their use. InsertedBy_ holds the company row id and
            ' goes into GN_Company_ID. UpdatedBy_ holds the current user's row id and goes into
            ' the InsertedBy column.
            Dim InsertedBy_ As Integer = CurrentCompanyInfo_.RowID
            Dim UpdatedBy_ As Integer = CurrentUserInfo_.RowID
            Dim FDateInsert_ As String = FarsiDate.strFarsiDate
            Dim FTimeInsert_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()


            ' Columns and values are matched by position. Element k of ValuesArray is written to
            ' element k of ColumnsArray, so both arrays must keep the same length and order. For
            ' example, the fourth value, RowIndex_, lands in the RowIndex column.
            Dim ColumnsArray() As Object = {GN_Company_ID _
                                             , SK_CertificatePatternTablesValues_ID _
                                             , SK_CertificatePatternTablesColumns_ID _
                                             , SK_CertificatePatternTablesValuesMergeFrom.RowIndex _
                                             , SK_CertificatePatternTablesValuesMergeFrom.ColumnIndex _
                                             , RowDesc _
                                             , InsertedBy _
                                             , FDateInsert _
                                             , SK_CertificatePatternTablesValuesMergeFrom.FTimeInsert _
                                             , SK_CertificatePatternTablesValuesMergeFrom.UniqueIdentifierValue _
                                            }

            Dim ValuesArray() As Object = {InsertedBy_ _
                                             , SK_CertificatePatternTablesValues_ID_ _
                                             , SK_CertificatePatternTablesColumns_ID_ _
                                             , RowIndex_ _
                                             , ColumnIndex_ _
                                             , RowDesc_ _
                                             , UpdatedBy_ _
                                             , FDateInsert_ _
                                             , FTimeInsert_ _
                                             , UniqueIdentifierValue_ _
                                            }

            ' The builder returns a new command, which then gets the stored connection and
            ' transaction. Without the transaction, a command on a connection with an open
            ' transaction would fail.
            Insert_Com = SQL_Builder.Build_Insert_Command(TableName_, ColumnsArray, ValuesArray)
            Insert_Com.Connection = Connection_
            Insert_Com.Transaction = Transaction_
            Insert_Com.ExecuteNonQuery()
            ' Reached only when ExecuteNonQuery did not throw. The number of affected rows is not
            ' checked here.
            Ret = True

         Catch SqlExc As SqlException
            ' The error number is stored as "VB error number/SqlException.ErrorCode", for example
            ' "5/-2146232060", so both codes survive in one string.
            Err_.ErrDesc = SqlExc.Message
            Err_.ErrNumber = Err.Number & "/" & SqlExc.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Insert_"
         Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Insert_"
         Finally
            ' Runs on success and on failure, so the command is released even when an exception
            ' was recorded and swallowed.
            Insert_Com.Dispose()
         End Try
         Return Ret

      End Function
#End Region
#Region "(D) Delete Methods"
      ''' <summary>
      ''' Removes the row with the given RowID, filtering only on that column and not on the
      ''' company. The result is True only if at least one row was affected, so a missing RowID
      ''' gives False without any error being recorded.
      ''' </summary>
      Public Function Delete_(ByVal RowID_ As Int64) As Boolean
         Dim Ret As Boolean = False
         Dim Del_Com As New SqlCommand
         Try
            Dim ColumnsArray() As Object = {RowID}
            Dim ValuesArray() As Object = {RowID_}

            Del_Com = SQL_Builder.Build_Delete_Command(TableName_, ColumnsArray, ValuesArray)
            Del_Com.Connection = Connection_
            Del_Com.Transaction = Transaction_
            ' ExecuteNonQuery returns the number of rows deleted. With zero rows, Ret stays False.
            If Del_Com.ExecuteNonQuery > 0 Then
               Ret = True
            End If
         Catch SqlExc As SqlException
            Err_.ErrDesc = SqlExc.Message
            Err_.ErrNumber = Err.Number & "/" & SqlExc.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Delete_"
         Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Delete_"
         Finally
            Del_Com.Dispose()
         End Try
         Return Ret
      End Function

      ''' <summary>
      ''' Removes every row of the current company linked to one SK_CertificatePatternTablesValues
      ''' row. It returns True whenever the statement runs, even if no rows matched, unlike Delete_.
      ''' Errors are recorded in Err_ and give False.
      ''' </summary>
      Public Function Delete_By_SK_CertificatePatternTablesValues_ID(ByVal SK_CertificatePatternTablesValues_ID_ As Int64) As Boolean
         Dim Ret As Boolean = False
         Dim Del_Com As New SqlCommand
         Try
            Dim SQLQuery As String = ""
            SQLQuery &= "DELETE SK_CertificatePatternTablesValuesMergeFrom " & vbCrLf
            SQLQuery &= "WHERE (GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SQLQuery &= "AND (SK_CertificatePatternTablesValues_ID = @SK_CertificatePatternTablesValues_ID)" & vbCrLf
            SQLQuery &= vbCrLf

            Del_Com.Connection = Connection_
            Del_Com.Transaction = Transaction_
            ' Allows up to 300 seconds, because a single parent value can have many merge rows to
            ' delete.
            Del_Com.CommandTimeout = 300
            Del_Com.CommandType = CommandType.Text
            Del_Com.CommandText = SQLQuery

            With Del_Com
               ' The company id comes from CurrentCompanyInfo_, so only the current company's rows
               ' can be deleted.
               .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
               .Parameters.AddWithValue("@SK_CertificatePatternTablesValues_ID", SK_CertificatePatternTablesValues_ID_)
            End With

            Del_Com.ExecuteNonQuery()
            Ret = True
         Catch SqlExc As SqlException
            Err_.ErrDesc = SqlExc.Message
            Err_.ErrNumber = Err.Number & "/" & SqlExc.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Delete_By_SK_CertificatePatternTablesValues_ID"
         Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Delete_By_SK_CertificatePatternTablesValues_ID"
         Finally
            Del_Com.Dispose()
         End Try
         Return Ret
      End Function

#End Region
#Region "(E) Select Methods"
      ''' <summary>
      ''' Returns every column of the row with the given RowID, using a private connection. After
      ''' recording the error in Err_, it rethrows, so failures reach the caller. That includes
      ''' CanEdit and CanDelete.
      ''' </summary>
      Public Function Select_By_RowID(ByVal RowID_ As Int64) As DataTable
         Dim Ret As New DataSet
         Dim Adapt As New SqlDataAdapter
         Dim Conn As New SqlConnection(CnString)
         Dim Com As New SqlCommand
         Try
            Conn.Open()
            Com = SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
            Com.Connection = Conn
            Com.Parameters.AddWithValue("@RowID", RowID_)
            Adapt.SelectCommand = Com
            Adapt.Fill(Ret)
         Catch SqlExc As SqlException
            Err_.ErrDesc = SqlExc.Message
            Err_.ErrNumber = Err.Number & "/" & SqlExc.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
            Throw
         Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
            Throw
         Finally
            Com.Dispose()
            Adapt.Dispose()
            ' The connection is closed only if Open succeeded. A failed Open leaves it closed, and
            ' it is not touched.
            If Conn.State = ConnectionState.Open Then
               Conn.Close()
            End If
         End Try
         ' Fill always creates at least one table for a successful SELECT. A missing RowID
         ' therefore returns an empty table, not an error.
         Return Ret.Tables(0)
      End Function

      ''' <summary>
      ''' Returns the current company's merge rows for one values id, with the inserting and
      ''' updating users' names added as InsertedBy_N and UpdatedBy_N. LEFT JOIN keeps rows whose
      ''' user id has no SC_UserInfo match, with null names.
      ''' </summary>
      Public Function Select_All(ByVal SK_CertificatePatternTablesValues_ID_ As Int64, ByVal Where_ As String) As DataTable
         Dim Ret As New DataSet
         Dim Adapt As New SqlDataAdapter
         Dim Conn As New SqlConnection(CnString)
         Dim Com As New SqlCommand
         Try
            Dim SQLQuery As String = ""
            SQLQuery &= "SELECT A.*" & vbCrLf
            SQLQuery &= ",U1.RowName AS InsertedBy_N" & vbCrLf
            SQLQuery &= ",U2.RowName AS UpdatedBy_N" & vbCrLf
            SQLQuery &= "FROM SK_CertificatePatternTablesValuesMergeFrom A " & vbCrLf
            SQLQuery &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
            SQLQuery &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
            SQLQuery &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SQLQuery &= "AND (A.SK_CertificatePatternTablesValues_ID = @SK_CertificatePatternTablesValues_ID)" & vbCrLf
            SQLQuery &= vbCrLf

            Dim CmdStr As String = ""
            ' READ UNCOMMITTED lets the read see rows that other open transactions have not
            ' committed yet, and it avoids waiting on their locks.
            CmdStr &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            CmdStr &= "SELECT * FROM " & vbCrLf
            CmdStr &= "(" & SQLQuery & ")Q" & vbCrLf
            CmdStr &= "WHERE (1=1) " & vbCrLf
            ' Where_ is inserted as-is after WHERE (1=1), so it must be empty or start with AND or
            ' OR. It may refer to any column of Q, including the alias names. For example, "AND
            ' RowIndex = 2" keeps only the rows of row 2.
            CmdStr &= Where_ & vbCrLf
            CmdStr &= vbCrLf

            Conn.Open()
            Com.Connection = Conn
            Com.CommandType = CommandType.Text
            Com.CommandText = CmdStr

            With Com
               .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
               .Parameters.AddWithValue("@SK_CertificatePatternTablesValues_ID", SK_CertificatePatternTablesValues_ID_)
            End With

            Adapt.SelectCommand = Com
            Adapt.Fill(Ret)
         Catch SqlExc As SqlException
            Err_.ErrDesc = SqlExc.Message
            Err_.ErrNumber = Err.Number & "/" & SqlExc.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Select_All"
            Throw
         Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Select_All"
            Throw
         Finally
            Com.Dispose()
            Adapt.Dispose()
            If Conn.State = ConnectionState.Open Then
               Conn.Close()
            End If
         End Try
         Return Ret.Tables(0)
      End Function

      ''' <summary>
      ''' Returns the current company's merge rows whose column belongs to the given pattern table.
      ''' Each row also gets its parent table id, the ColumnValue of the linked values row, and the
      ''' user names. Where_ works as in Select_All.
      ''' </summary>
      Public Function Select_All_By_SK_CertificatePatternTables_ID(ByVal SK_CertificatePatternTables_ID_ As Int64, ByVal Where_ As String) As DataTable
         Dim Ret As New DataSet
         Dim Adapt As New SqlDataAdapter
         Dim Conn As New SqlConnection(CnString)
         Dim Com As New SqlCommand
         Try
            Dim SQLQuery As String = ""
            SQLQuery &= "SELECT A.*" & vbCrLf
            SQLQuery &= ",CPTC.SK_CertificatePatternTables_ID" & vbCrLf
            SQLQuery &= ",CPTV.ColumnValue" & vbCrLf
            SQLQuery &= ",U1.RowName AS InsertedBy_N" & vbCrLf
            SQLQuery &= ",U2.RowName AS UpdatedBy_N" & vbCrLf
            SQLQuery &= "FROM SK_CertificatePatternTablesValuesMergeFrom A " & vbCrLf
            SQLQuery &= "LEFT JOIN SK_CertificatePatternTablesColumns CPTC ON A.SK_CertificatePatternTablesColumns_ID = CPTC.RowID" & vbCrLf
            SQLQuery &= "LEFT JOIN SK_CertificatePatternTablesValues CPTV ON A.SK_CertificatePatternTablesValues_ID = CPTV.RowID" & vbCrLf
            SQLQuery &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
            SQLQuery &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
            SQLQuery &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            ' This condition sits in WHERE, on a LEFT JOIN column. A merge row with no matching
            ' SK_CertificatePatternTablesColumns row has a null id here, so it is dropped instead
            ' of being kept.
            SQLQuery &= "AND (CPTC.SK_CertificatePatternTables_ID = @SK_CertificatePatternTables_ID)" & vbCrLf
            SQLQuery &= vbCrLf

            Dim CmdStr As String = ""
            CmdStr &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            CmdStr &= "SELECT * FROM " & vbCrLf
            CmdStr &= "(" & SQLQuery & ")Q" & vbCrLf
            CmdStr &= "WHERE (1=1) " & vbCrLf
            CmdStr &= Where_ & vbCrLf
            CmdStr &= vbCrLf

            Conn.Open()
            Com.Connection = Conn
            Com.CommandType = CommandType.Text
            Com.CommandText = CmdStr

            With Com
               .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
               .Parameters.AddWithValue("@SK_CertificatePatternTables_ID", SK_CertificatePatternTables_ID_)
            End With

            Adapt.SelectCommand = Com
            Adapt.Fill(Ret)
         Catch SqlExc As SqlException
            Err_.ErrDesc = SqlExc.Message
            Err_.ErrNumber = Err.Number & "/" & SqlExc.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Select_All_By_SK_CertificatePatternTables_ID"
            Throw
         Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Select_All_By_SK_CertificatePatternTables_ID"
            Throw
         Finally
            Com.Dispose()
            Adapt.Dispose()
            If Conn.State = ConnectionState.Open Then
               Conn.Close()
            End If
         End Try
         Return Ret.Tables(0)
      End Function

      ''' <summary>
      ''' Looks up the ColumnOrder of the column linked to one merge row. It returns 1 if the query
      ''' fails, because the error is only recorded in Err_ and ColumnOrder keeps its starting
      ''' value.
      ''' </summary>
      Public Function Get_ColumnOrder(ByVal RowID_ As Int64) As Integer
         Dim ColumnOrder As Integer = 1
         Dim Conn As New SqlConnection(CnString)
         Dim Com As New SqlCommand

         Try
            Dim SQLQuery As String = ""
            SQLQuery &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SQLQuery &= "SELECT CPTC.ColumnOrder" & vbCrLf
            SQLQuery &= "FROM SK_CertificatePatternTablesValuesMergeFrom A" & vbCrLf
            SQLQuery &= "LEFT JOIN SK_CertificatePatternTablesColumns CPTC ON A.SK_CertificatePatternTablesColumns_ID = CPTC.RowID" & vbCrLf
            SQLQuery &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SQLQuery &= "AND (A.RowID = @RowID)" & vbCrLf
            SQLQuery &= vbCrLf

            Conn.Open()
            Com.Connection = Conn
            ' Allows up to 2000 seconds for this single-value lookup.
            Com.CommandTimeout = 2000
            Com.CommandType = CommandType.Text
            Com.CommandText = SQLQuery

            With Com
               .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
               .Parameters.AddWithValue("@RowID", RowID_)
            End With
            ' ExecuteScalar gives Nothing when no merge row matches, and DBNull when the joined
            ' column row is missing. Both go through Validating.GetNumericValue with 1 as its
            ' second argument before being converted to Integer.
            ColumnOrder = Convert.ToInt32(Validating.GetNumericValue(Com.ExecuteScalar(), 1))

         Catch SqlExc As SqlException
            Err_.ErrDesc = SqlExc.Message
            Err_.ErrNumber = Err.Number & "/" & SqlExc.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Get_ColumnOrder"
         Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Get_ColumnOrder"
         Finally
            Com = Nothing
            If Conn.State = ConnectionState.Open Then
               Conn.Close()
            End If
         End Try
         Return ColumnOrder

      End Function
#End Region
#Region "(F) Change_Status Methods"

#End Region
#Region "(G) IsExists Methods"

#End Region
#Region "(H) Can_ Methods"
      ''' <summary>
      ''' Checks that the row still exists before editing. On failure it stores the not-found
      ''' message in Err_ and, if IsShowErrMsg_ is True, shows it. A database error from
      ''' Select_By_RowID is thrown out of this function, not reported through Err_.
      ''' </summary>
      Public Function CanEdit(ByVal RowID_ As Int64, ByVal IsShowErrMsg_ As Boolean) As Boolean

         CanEdit = False
         ' Clears any earlier error first, so a True result leaves Err_ empty and a False result
         ' holds only this check's message.
         Err_.ClearErr()
         If Select_By_RowID(RowID_).Rows.Count = 0 Then
            Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
            GoTo ExitFunction
         End If

         CanEdit = True
ExitFunction:
         ' Both parts are Booleans, so the non-short-circuit And is harmless. The message appears
         ' only when the check failed and the caller asked for it.
         If CanEdit = False And IsShowErrMsg_ = True Then Err_.MsgErr()
      End Function

      ''' <summary>
      ''' Same existence check as CanEdit, but with the delete wording. A row that has already been
      ''' removed returns False instead of letting Delete_ quietly affect zero rows.
      ''' </summary>
      Public Function CanDelete(ByVal RowID_ As Int64, ByVal IsShowErrMsg_ As Boolean) As Boolean

         CanDelete = False
         Err_.ClearErr()
         ' Loads the whole row just to count it. One row means it exists, and zero rows stores the
         ' message and jumps to ExitFunction.
         If Select_By_RowID(RowID_).Rows.Count = 0 Then
            Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
            GoTo ExitFunction
         End If


         CanDelete = True
ExitFunction:
         If CanDelete = False And IsShowErrMsg_ = True Then Err_.MsgErr()
      End Function

#End Region
   End Class

End Namespace
