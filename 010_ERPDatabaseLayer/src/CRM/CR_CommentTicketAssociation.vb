Option Explicit On
Imports WelmeviaLibrary.WelmeviaSQL
Imports WelmeviaLibrary.WelmeviaValidation
Imports System.Data
Imports System.Data.SqlClient

Namespace CRM
''' <summary>
''' Stores and reads the rows that attach comments to tickets, each row carrying an ordering value,
''' an active flag and audit columns. The four write methods build their commands through
''' SQL_Builder and run them on the caller-supplied Connection and Transaction, so several writes
''' can share one transaction. The read methods ignore those two properties and open and close their
''' own connection from the global connection string. Failures are recorded in the shared
''' ERP_Common.PublicVariables.Err_ object and reported through the return value, except in the two
''' list queries, which record and then rethrow. Company and user values come from the global
''' current company and user info. CanEdit and CanDelete check that the row exists and then defer to
''' CR_Comment for the linked comment.
''' </summary>
Public Class CR_CommentTicketAssociation
    ''' <summary>
    ''' Prefix joined with each method's name into Err_.ErrRutine, so a recorded error names the
    ''' method it came from.
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.CRM.CR_CommentTicketAssociation."
    ''' <summary>
    ''' Passed to SQL_Builder by the write methods and Select_By_RowID, while the hand-written
    ''' queries further down spell the table name out, so a rename has to change both.
    ''' </summary>
    Public Const TableName_ As String = "CR_CommentTicketAssociation"
    '*** CR_CommentTicketAssociation Fields  DB ***
    Public Const RowID As String = "RowID"
    ''' <summary>
    ''' The column constants below are used as ColName entries and must match the database column
    ''' names exactly; GN_Company_ID is filled from the current company on insert, and every list
    ''' query filters on it.
    ''' </summary>
    Public Const GN_Company_ID As String = "GN_Company_ID"
    Public Const CR_Comment_ID As String = "CR_Comment_ID"
    Public Const CR_Ticket_ID As String = "CR_Ticket_ID"
    Public Const SortIndex As String = "SortIndex"
    Public Const IsActive As String = "IsActive"
    Public Const RowDesc As String = "RowDesc"
    Public Const InsertedBy As String = "InsertedBy"
    Public Const UpdatedBy As String = "UpdatedBy"
    ''' <summary>
    ''' FDateInsert and FDateUpdate hold date strings from the Farsi date helper, and the FTime
    ''' columns hold a formatted time string. None of these are server timestamps.
    ''' </summary>
    Public Const FDateInsert As String = "FDateInsert"
    Public Const FDateUpdate As String = "FDateUpdate"
    Public Const FTimeInsert As String = "FTimeInsert"
    Public Const FTimeUpdate As String = "FTimeUpdate"
    ''' <summary>
    ''' Insert_ writes neither InsertServerDateTime nor RowUpdateVersion, so any value those columns
    ''' get on insert comes from the database, not from this class.
    ''' </summary>
    Public Const InsertServerDateTime As String = "InsertServerDateTime"
    Public Const UpdateServerDateTime As String = "UpdateServerDateTime"
    ''' <summary>
    ''' Only Update_ touches this column, giving it the expression RowUpdateVersion + 1;
    ''' Update_SortIndex leaves it unchanged.
    ''' </summary>
    Public Const RowUpdateVersion As String = "RowUpdateVersion"
    Public Const UniqueIdentifierValue As String = "UniqueIdentifierValue"
#Region "Standard_VBClass_Member"
    ''' <summary>
    ''' Used by all four write methods. It may be Nothing, in which case the commands run on
    ''' Connection without a transaction; when it is set, it must belong to Connection.
    ''' </summary>
    Public Property Transaction() As SqlTransaction
        Get
            Return Transaction_
        End Get
        Set(ByVal Value As SqlTransaction)
            Transaction_ = Value
        End Set
    End Property
    Private Transaction_ As SqlTransaction

    ''' <summary>
    ''' Has to be open before any write is called, because the write methods never open or close it;
    ''' the read methods do not use it.
    ''' </summary>
    Public Property Connection() As SqlConnection
        Get
            Return Connection_
        End Get
        Set(ByVal Value As SqlConnection)
            Connection_ = Value
        End Set
    End Property
    Private Connection_ As SqlConnection

    ''' <summary>
    ''' Use this constructor when the instance will write, passing the transaction and connection
    ''' the caller already owns.
    ''' </summary>
    Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
        MyBase.New()
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub
    ''' <summary>
    ''' Leaves Connection and Transaction as Nothing. That is enough for the reads and for CanEdit
    ''' and CanDelete, but a write made this way fails inside its Try block and returns False with
    ''' Err_ filled.
    ''' </summary>
    Public Sub New()
    End Sub
#End Region

    ''' <summary>
    ''' Adds a row for the current company and user, stamped with the current date and time.
    ''' SortIndex comes from the caller, usually from Get_New_SortIndex. Returns True only when
    ''' ExecuteNonQuery did not throw.
    ''' </summary>
    Public Function Insert_( _
                            ByVal CR_Comment_ID_ As Long _
                            , ByVal CR_Ticket_ID_ As Long _
                            , ByVal SortIndex_ As Decimal _
                            , ByVal RowDesc_ As String _
                            , ByVal UniqueIdentifierValue_ As String _
                            ) As Boolean
        Const MethodName_ As String = ClassFullName_ & "Insert_"
        Dim I_Insert As Boolean = False
        ' Created before the Try block so the Finally block always has a command to dispose, even
        ' if building the real one fails.
        Dim cmd As New SqlClient.SqlCommand
        Try
            Dim GN_Company_ID_ As Integer = ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID
            Dim InsertedBy_ As Integer = ERP_Common.PublicVariables.CurrentUserInfo_.RowID
            Dim FDateInsert_ As String = WelmeviaLibrary.FarsiDate.strFarsiDate
            Dim FTimeInsert_ As String = WelmeviaLibrary.Common.Common.MyFormatTime
            ' ColName and ColValue are paired by position. A new column must go in at the same
            ' index in both arrays, or values land in the wrong columns.
            Dim ColName() As Object = {GN_Company_ID, CR_Comment_ID, CR_Ticket_ID, SortIndex, RowDesc, InsertedBy _
                                        , FDateInsert, FTimeInsert _
                                        , UniqueIdentifierValue _
                                }

            Dim ColValue() As Object = {GN_Company_ID_, CR_Comment_ID_, CR_Ticket_ID_, SortIndex_, RowDesc_, InsertedBy_ _
                                        , FDateInsert_, FTimeInsert_ _
                                        , UniqueIdentifierValue_ _
                                        }

            ' The builder returns a new command that replaces cmd, so Connection and Transaction
            ' have to be attached afterwards, as the next two lines do.
            cmd = SQL_Builder.Build_Insert_Command(TableName_, ColName, ColValue)

            cmd.Connection = Connection_
            cmd.Transaction = Transaction_

            cmd.ExecuteNonQuery()
            ' True means no exception was raised; the number of affected rows is not checked.
            I_Insert = True

        Catch ex As SqlException
            ' A SqlException is recorded as its message plus "Err.Number/ErrorCode" in the shared
            ' Err_ and then swallowed, so the caller learns of the failure only through the False
            ' return and Err_. The same pattern repeats in every method below.
            Dim Str_Err As String = ex.Message
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Str_Err
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = MethodName_
            End With
        Catch ex As Exception
            ' Any other exception is recorded from the VB Err object, which holds the same
            ' failure.
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = MethodName_
            End With
        Finally
            cmd.Dispose()
        End Try
        Return I_Insert
    End Function

    ''' <summary>
    ''' Rewrites the editable fields and the audit fields of one row found by RowID. Company,
    ''' comment and ticket cannot be changed here; to move a link, delete it and insert a new one.
    ''' </summary>
    Public Function Update_( _
                            ByVal RowID_ As Long _
                            , ByVal SortIndex_ As Decimal _
                            , ByVal RowDesc_ As String _
                            , ByVal IsActive_ As Boolean _
                            ) As Boolean
        Const MethodName_ As String = ClassFullName_ & "Update_"
        Dim I_Update As Boolean = False
        Dim cmd As New SqlClient.SqlCommand
        Try
            Dim UpdatedBy_ As Integer = ERP_Common.PublicVariables.CurrentUserInfo_.RowID
            Dim FDateUpdate_ As String = WelmeviaLibrary.FarsiDate.strFarsiDate
            Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime
            ' These two values are strings holding SQL expressions behind a marker prefix rather
            ' than plain data, and SQL_Builder.Build_Update_Command decides how they reach the
            ' statement. Both must stay paired with their column names at the same positions
            ' below.
            Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
            Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

            Dim ColName() As Object = {IsActive, SortIndex, RowDesc _
                                       , UpdatedBy, FDateUpdate, FTimeUpdate _
                                       , UpdateServerDateTime, RowUpdateVersion _
                                        }
            Dim ColValue() As Object = {IsActive_, SortIndex_, RowDesc_ _
                                        , UpdatedBy_, FDateUpdate_, FTimeUpdate_ _
                                        , UpdateServerDateTime_, RowUpdateVersion_ _
                                        }

            ' The @RowID placeholder is filled by the parameter added after the builder returns;
            ' the two names must match exactly.
            Dim WhereStr As String = "(RowID = @RowID)"

            cmd = SQL_Builder.Build_Update_Command(TableName_, ColName, ColValue, WhereStr)
            cmd.Connection = Connection_
            cmd.Transaction = Transaction_

            cmd.Parameters.AddWithValue("@RowID", RowID_)

            cmd.ExecuteNonQuery()
            ' This is True even when no row has that RowID, because the affected count is ignored;
            ' Update_SortIndex checks it instead.
            I_Update = True

        Catch ex As SqlException
            Dim Str_Err As String = ex.Message
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Str_Err
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = MethodName_
            End With
        Catch ex As Exception
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = MethodName_
            End With
        Finally
            cmd.Dispose()
        End Try
        Return I_Update
    End Function

    ''' <summary>
    ''' Changes only SortIndex and leaves the audit fields and RowUpdateVersion alone. For example,
    ''' RowID 42 with no such row affects 0 rows and returns False with Err_ untouched, while a
    ''' match returns True.
    ''' </summary>
    Public Function Update_SortIndex( _
                            ByVal RowID_ As Long _
                            , ByVal SortIndex_ As Decimal _
                            ) As Boolean
        Const MethodName_ As String = ClassFullName_ & "Update_SortIndex"
        Dim I_Update As Boolean = False
        Dim cmd As New SqlClient.SqlCommand
        Try

            Dim ColName() As Object = {SortIndex}
            Dim ColValue() As Object = {SortIndex_}

            Dim WhereStr As String = "(RowID = @RowID)"

            cmd = SQL_Builder.Build_Update_Command(TableName_, ColName, ColValue, WhereStr)
            cmd.Connection = Connection_
            cmd.Transaction = Transaction_

            cmd.Parameters.AddWithValue("@RowID", RowID_)

            If cmd.ExecuteNonQuery > 0 Then
                I_Update = True
            End If

        Catch ex As SqlException
            Dim Str_Err As String = ex.Message
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Str_Err
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = MethodName_
            End With
        Catch ex As Exception
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = MethodName_
            End With
        Finally
            cmd.Dispose()
        End Try
        Return I_Update
    End Function

    ''' <summary>
    ''' Removes one row by RowID, handed to the builder as a column and value pair. Returns True
    ''' whenever no exception occurred, even if nothing was deleted.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Long) As Boolean
        Const MethodName_ As String = ClassFullName_ & "Delete_"
        Dim I_Delete As Boolean = False
        Dim cmd As New SqlClient.SqlCommand
        Try
            Dim ColName() As Object = {RowID}
            Dim ColValue() As Object = {RowID_}

            cmd = SQL_Builder.Build_Delete_Command(TableName_, ColName, ColValue)
            cmd.Connection = Connection_
            cmd.Transaction = Transaction_

            cmd.ExecuteNonQuery()
            I_Delete = True

        Catch ex As SqlException
            Dim Str_Err As String = ex.Message
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Str_Err
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = MethodName_
            End With
        Catch ex As Exception
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = MethodName_
            End With
        Finally
            cmd.Dispose()
        End Try
        Return I_Delete
    End Function

    ''' <summary>
    ''' Reads one row on its own connection, outside any caller transaction. On error it records
    ''' Err_ and still returns a table, which then has no rows.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable
        Const MethodName_ As String = ClassFullName_ & "Select_By_RowID"
        Dim ds As New DataSet
        Dim da As New SqlDataAdapter
        Dim cn As New SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim cmd As New SqlClient.SqlCommand
        Try
            cn.Open()

            Dim WhereStr As String = "(RowID = @RowID)"

            cmd = SQL_Builder.Build_SelectAll_Command(TableName_, WhereStr)
            cmd.Connection = cn

            cmd.Parameters.AddWithValue("@RowID", RowID_)

            da.SelectCommand = cmd
            da.Fill(ds)
        Catch ex As SqlException
            Dim Str_Err As String = ex.Message
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Str_Err
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = MethodName_
            End With
        Catch ex As Exception
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = MethodName_
            End With
        Finally
            cmd.Dispose()
            da.Dispose()
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
        End Try
        ' When Fill never ran, the DataSet has no tables. Adding an empty one means callers always
        ' get a table; CanEdit and CanDelete read Rows.Count = 0 as "not found".
        If ds.Tables.Count = 0 Then
            ds.Tables.Add(New DataTable)
        End If
        Return ds.Tables(0)
    End Function

    ''' <summary>
    ''' Lists a ticket's links for the current company, adding the comment text and the names of the
    ''' inserting and updating users. The inner query S is wrapped as the derived table Q, so Where_
    ''' and SortFileds_ refer to Q's columns: A.*, Comment, InsertedBy_N and UpdatedBy_N.
    ''' </summary>
    Public Function Select_All( _
                            ByVal IsActive_ As ERP_Common.Enums.IsActive _
                            , ByVal CR_Ticket_ID_ As Long _
                            , ByVal Where_ As String, ByVal SortFileds_ As String _
                           ) As DataTable
        Const MethodName_ As String = ClassFullName_ & "Select_All"
        Dim ds As New DataSet
        Dim da As New SqlDataAdapter
        Dim cn As New SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim cmd As New SqlClient.SqlCommand
        Try
            ' Any IsActive value other than the three handled cases leaves the filter empty, which
            ' means no active filter at all.
            Dim IsActiveStr As String = ""
            Select Case IsActive_
                Case ERP_Common.Enums.IsActive.All
                    IsActiveStr = ""
                Case ERP_Common.Enums.IsActive.Active
                    ' Starts with "and" because it is appended after the WHERE (1=1) and AND chain
                    ' of S.
                    IsActiveStr = "and (A.IsActive=1)"
                Case ERP_Common.Enums.IsActive.InActive
                    IsActiveStr = "and (A.IsActive=0)"
            End Select

            Dim S As String = ""
            S &= "SELECT A.*" & vbNewLine
            S &= ",C.Comment" & vbNewLine
            S &= ",U1.RowName AS InsertedBy_N" & vbNewLine
            S &= ",U2.RowName AS UpdatedBy_N" & vbNewLine
            S &= "FROM CR_CommentTicketAssociation A " & vbNewLine
            S &= "LEFT JOIN CR_Comment C ON A.CR_Comment_ID = C.RowID" & vbNewLine
            S &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbNewLine
            S &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbNewLine
            ' WHERE (1=1) lets every later fragment, including the optional active filter, begin
            ' with AND.
            S &= "WHERE (1=1)" & vbNewLine
            S &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            S &= "AND (A.CR_Ticket_ID = @CR_Ticket_ID)" & vbNewLine
            S &= IsActiveStr & vbNewLine
            Dim sqlText As String = ""
            ' READ UNCOMMITTED lets this read see rows still uncommitted in other transactions,
            ' without waiting on their locks.
            sqlText &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            sqlText &= "SELECT * FROM " & vbNewLine
            sqlText &= "(" & S & ")Q" & vbNewLine
            sqlText &= "WHERE (1=1) " & vbNewLine
            ' Inserted verbatim after WHERE (1=1). It must be empty or begin with AND and name
            ' columns of Q, for example "AND InsertedBy_N IS NOT NULL".
            sqlText &= Where_ & vbNewLine
            ' SortFileds_ must not be Nothing, because .Trim on Nothing throws; that exception is
            ' recorded and rethrown below.
            If SortFileds_.Trim.Length > 0 Then
                sqlText &= "ORDER BY " & SortFileds_ & vbNewLine
            Else
                ' The default order is by SortIndex ascending, the same value Get_New_SortIndex
                ' extends.
                sqlText &= "ORDER BY SortIndex ASC" & vbNewLine
            End If
            sqlText &= vbNewLine

            cn.Open()
            cmd.Connection = cn
            cmd.CommandType = CommandType.Text
            cmd.CommandText = sqlText

            With cmd
                ' The company comes from the global current company, so the list is always limited
                ' to the logged-in company whatever Where_ says.
                .Parameters.AddWithValue("@GN_Company_ID", ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@CR_Ticket_ID", CR_Ticket_ID_)
            End With

            da.SelectCommand = cmd
            da.Fill(ds)
        Catch ex As SqlException
            Dim Str_Err As String = ex.Message
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Str_Err
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = MethodName_
            End With
            ' Unlike the write methods, both list queries rethrow after recording Err_, so callers
            ' must handle the exception.
            Throw
        Catch ex As Exception
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = MethodName_
            End With
            Throw
        Finally
            cmd.Dispose()
            da.Dispose()
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
        End Try
        ' Reached only after Fill succeeded, and Fill creates the result table even when no rows
        ' match.
        Return ds.Tables(0)
    End Function

    ''' <summary>
    ''' Built the same way as Select_All but returns only RowID and SortIndex. Walking its rows in
    ''' order while calling Update_SortIndex with 1, 2, 3 turns values such as 1, 3, 7 into a
    ''' gap-free sequence.
    ''' </summary>
    Public Function Select_RowIDsFor_RenumberSortIndex( _
                          ByVal IsActive_ As ERP_Common.Enums.IsActive _
                          , ByVal CR_Ticket_ID_ As Long _
                          , ByVal Where_ As String, ByVal SortFileds_ As String _
                         ) As DataTable
        Const MethodName_ As String = ClassFullName_ & "Select_RowIDsFor_RenumberSortIndex"
        Dim ds As New DataSet
        Dim da As New SqlDataAdapter
        Dim cn As New SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim cmd As New SqlClient.SqlCommand
        Try
            Dim IsActiveStr As String = ""
            Select Case IsActive_
                Case ERP_Common.Enums.IsActive.All
                    IsActiveStr = ""
                Case ERP_Common.Enums.IsActive.Active
                    IsActiveStr = "and (A.IsActive=1)"
                Case ERP_Common.Enums.IsActive.InActive
                    IsActiveStr = "and (A.IsActive=0)"
            End Select

            Dim S As String = ""
            S &= "SELECT A.RowID, A.SortIndex " & vbNewLine
            S &= "FROM CR_CommentTicketAssociation A " & vbNewLine
            S &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbNewLine
            S &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbNewLine
            S &= "WHERE (1=1)" & vbNewLine
            S &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            S &= "AND (A.CR_Ticket_ID = @CR_Ticket_ID)" & vbNewLine
            S &= IsActiveStr & vbNewLine
            Dim sqlText As String = ""
            sqlText &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            sqlText &= "SELECT * FROM " & vbNewLine
            sqlText &= "(" & S & ")Q" & vbNewLine
            sqlText &= "WHERE (1=1) " & vbNewLine
            sqlText &= Where_ & vbNewLine
            If SortFileds_.Trim.Length > 0 Then
                sqlText &= "ORDER BY " & SortFileds_ & vbNewLine
            Else
                sqlText &= "ORDER BY SortIndex ASC" & vbNewLine
            End If
            sqlText &= vbNewLine

            cn.Open()
            cmd.Connection = cn
            cmd.CommandType = CommandType.Text
            cmd.CommandText = sqlText

            With cmd
                .Parameters.AddWithValue("@GN_Company_ID", ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@CR_Ticket_ID", CR_Ticket_ID_)
            End With

            da.SelectCommand = cmd
            da.Fill(ds)
        Catch ex As SqlException
            Dim Str_Err As String = ex.Message
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Str_Err
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = MethodName_
            End With
            Throw
        Catch ex As Exception
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = MethodName_
            End With
            Throw
        Finally
            cmd.Dispose()
            da.Dispose()
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
        End Try
        Return ds.Tables(0)
    End Function

    ''' <summary>
    ''' Returns one more than the highest SortIndex on the ticket for the current company, counting
    ''' active and inactive rows alike. With existing values 1, 2 and 5 it returns 6; with no rows,
    ''' MAX is NULL, ISNULL makes it 0, and the result is 1. On error it returns the initial 1.
    ''' </summary>
    Public Function Get_New_SortIndex(ByVal CR_Ticket_ID_ As Long) As Decimal
        Const MethodName_ As String = ClassFullName_ & "Get_New_SortIndex"
        Dim I_Get_New_SortIndex As Long = 1
        Dim cn As New SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim cmd As New SqlClient.SqlCommand
        Try
            Dim sqlText As String = ""
            ' Because it runs on its own connection under READ UNCOMMITTED, rows already inserted
            ' in a caller's open transaction are counted, so consecutive inserts in that
            ' transaction still get increasing values.
            sqlText &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            sqlText &= "SELECT ISNULL(MAX(A.SortIndex),0) + 1" & vbNewLine
            sqlText &= "FROM CR_CommentTicketAssociation A" & vbNewLine
            sqlText &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            sqlText &= "AND (A.CR_Ticket_ID = @CR_Ticket_ID)" & vbNewLine
            sqlText &= vbNewLine

            cn.Open()
            cmd.Connection = cn
            cmd.CommandType = CommandType.Text
            cmd.CommandText = sqlText

            With cmd
                .Parameters.AddWithValue("@GN_Company_ID", ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@CR_Ticket_ID", CR_Ticket_ID_)
            End With

            I_Get_New_SortIndex = Validating.GetNumericValue(cmd.ExecuteScalar(), 1)

        Catch ex As SqlException
            Dim Str_Err As String = ex.Message
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Str_Err
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = MethodName_
            End With
        Catch ex As Exception
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = MethodName_
            End With
        Finally
            cmd = Nothing
            ' Closes only when the connection was actually opened; if cn.Open failed, there is
            ' nothing to close.
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
        End Try
        Return I_Get_New_SortIndex
    End Function

    ''' <summary>
    ''' Looks up the comment a link row points to. Returns -1 when the row does not exist or the
    ''' query fails, so callers must treat -1 as "no comment" rather than as an ID.
    ''' </summary>
    Public Function Get_CR_Comment_ID(ByVal RowID_ As Long) As Long
        Const MethodName_ As String = ClassFullName_ & "Get_CR_Comment_ID"
        Dim I_CR_Comment_ID As Long = -1
        Dim cn As New SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim cmd As New SqlClient.SqlCommand
        Try
            Dim sqlText As String = ""
            sqlText &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            sqlText &= "SELECT A.CR_Comment_ID " & vbNewLine
            sqlText &= "FROM CR_CommentTicketAssociation A" & vbNewLine
            sqlText &= "WHERE (A.RowID = @RowID)" & vbNewLine
            sqlText &= vbNewLine

            cn.Open()
            cmd.Connection = cn
            ' CommandTimeout is in seconds, so this lookup may wait up to 2000 seconds before
            ' timing out.
            cmd.CommandTimeout = 2000
            cmd.CommandType = CommandType.Text
            cmd.CommandText = sqlText

            cmd.Parameters.AddWithValue("@RowID", RowID_)

            I_CR_Comment_ID = Validating.GetNumericValue(cmd.ExecuteScalar(), -1)

        Catch ex As SqlException
            Dim Str_Err As String = ex.Message
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Str_Err
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = MethodName_
            End With
        Catch ex As Exception
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = MethodName_
            End With
        Finally
            cmd = Nothing
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
        End Try
        Return I_CR_Comment_ID
    End Function

    ''' <summary>
    ''' Works the same way as Get_CR_Comment_ID but returns the ticket ID, with -1 again meaning no
    ''' row or a failure.
    ''' </summary>
    Public Function Get_CR_Ticket_ID(ByVal RowID_ As Long) As Long
        Const MethodName_ As String = ClassFullName_ & "Get_CR_Ticket_ID"
        Dim I_CR_Ticket_ID As Long = -1
        Dim cn As New SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim cmd As New SqlClient.SqlCommand
        Try
            Dim sqlText As String = ""
            sqlText &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            sqlText &= "SELECT A.CR_Ticket_ID " & vbNewLine
            sqlText &= "FROM CR_CommentTicketAssociation A" & vbNewLine
            sqlText &= "WHERE (A.RowID = @RowID)" & vbNewLine
            sqlText &= vbNewLine

            cn.Open()
            cmd.Connection = cn
            cmd.CommandTimeout = 2000
            cmd.CommandType = CommandType.Text
            cmd.CommandText = sqlText

            cmd.Parameters.AddWithValue("@RowID", RowID_)

            I_CR_Ticket_ID = Validating.GetNumericValue(cmd.ExecuteScalar(), -1)

        Catch ex As SqlException
            Dim Str_Err As String = ex.Message
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Str_Err
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = MethodName_
            End With
        Catch ex As Exception
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = MethodName_
            End With
        Finally
            cmd = Nothing
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
        End Try
        Return I_CR_Ticket_ID
    End Function

#Region "CanEdit & Can Delete"
    ''' <summary>
    ''' Clears Err_ first, so any message shown afterwards comes from this check. A missing row sets
    ''' a not-found message and jumps to the exit. Otherwise the decision is passed to
    ''' CR_Comment.CanEdit for the linked comment, which is given False so that only this method
    ''' shows a message, and only once.
    ''' </summary>
    Public Function CanEdit(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
        Dim I_CanEdit_CanDelete As Boolean = False
        ERP_Common.PublicVariables.Err_.ClearErr()

        Dim DT As DataTable = Select_By_RowID(RowID_)
        If DT.Rows.Count = 0 Then
            ' Replaces any ErrDesc that Select_By_RowID left after a query failure, so a failed
            ' read is reported as a record that was not found and cannot be edited.
            ERP_Common.PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
            GoTo ExitFunction
        End If

        Dim CR_Comment_ID_ As Long = Get_CR_Comment_ID(RowID_)
        Dim CR_Comment_ As New CR_Comment
        ' Receives -1 when the comment ID lookup fails, leaving that case to CR_Comment.CanEdit.
        ' Whatever that call leaves in Err_ is what MsgErr shows below.
        If CR_Comment_.CanEdit(CR_Comment_ID_, False) = True Then
            I_CanEdit_CanDelete = True
        End If
ExitFunction:
        ' With And, both operands are evaluated, which changes nothing here because both are plain
        ' Booleans; the message appears only when the check failed and the caller asked for it.
        If I_CanEdit_CanDelete = False And IsShowErrMsg_ = True Then
            ERP_Common.PublicVariables.Err_.MsgErr()
        End If
        Return I_CanEdit_CanDelete
    End Function

    ''' <summary>
    ''' Mirrors CanEdit: it checks that the row exists, sets the not-found message for deletion when
    ''' it does not, and otherwise defers to CR_Comment.CanDelete for the linked comment.
    ''' </summary>
    Public Function CanDelete(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
        Dim I_CanEdit_CanDelete As Boolean = False
        ERP_Common.PublicVariables.Err_.ClearErr()

        Dim DT As DataTable = Select_By_RowID(RowID_)
        If DT.Rows.Count = 0 Then
            ERP_Common.PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
            GoTo ExitFunction
        End If

        Dim CR_Comment_ID_ As Long = Get_CR_Comment_ID(RowID_)
        Dim CR_Comment_ As New CR_Comment
        If CR_Comment_.CanDelete(CR_Comment_ID_, False) = True Then
            I_CanEdit_CanDelete = True
        End If
ExitFunction:
        If I_CanEdit_CanDelete = False And IsShowErrMsg_ = True Then
            ERP_Common.PublicVariables.Err_.MsgErr()
        End If
        Return I_CanEdit_CanDelete
    End Function
#End Region

End Class
End Namespace
