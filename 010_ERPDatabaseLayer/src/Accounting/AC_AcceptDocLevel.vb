Imports System.Data.SqlClient
Imports WelmeviaLibrary
Imports WelmeviaLibrary.WelmeviaSQL
Imports WelmeviaLibrary.WelmeviaValidation
Imports ERP_Common

Namespace Accounting
''' <summary>
''' Reads and writes rows of the AC_AcceptDocLevel table for the company held in
''' PublicVariables.CurrentCompanyInfo_; each row has a name and a numeric AcceptLevel. Insert_,
''' Update_ and Delete_ build their commands through SQL_Builder and run them on the caller's
''' Connection_ and Transaction_, so several writes can share one transaction. The read and check
''' methods instead open their own connection from PublicVariables.CnString and close it before
''' returning. Get_New_AcceptLevel proposes the next level, and the two IsUnique_ checks let a
''' caller validate a name and a level before writing. No method rethrows: failures are written to
''' Err_ and the method returns its preset default, so callers must read Err_ to tell a failure from
''' a genuine False, -1 or empty table.
''' </summary>
Public Class AC_AcceptDocLevel
    ''' <summary>
    ''' Each catch block appends its own method name to this prefix, so ErrRutine holds the full
    ''' path of the routine that failed.
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Accounting.AC_AcceptDocLevel."
    Public Const TableName_ As String = "AC_AcceptDocLevel"

    ''' <summary>
    ''' Column names of the table, passed to SQL_Builder as field names; a misspelling here surfaces
    ''' only when a command runs against the database.
    ''' </summary>
    Public Const RowID As String = "RowID"
    Public Const GN_Company_ID As String = "GN_Company_ID"
    Public Const AC_FinancialYear_ID As String = "AC_FinancialYear_ID"
    Public Const RowName As String = "RowName"
    Public Const AcceptLevel As String = "AcceptLevel"
    Public Const RowDesc As String = "RowDesc"
    Public Const UniqueIdentifierValue As String = "UniqueIdentifierValue"


    ''' <summary>
    ''' Only Insert_, Update_ and Delete_ use this; the read and check methods ignore it and open
    ''' their own connection.
    ''' </summary>
    Public Property Transaction() As System.Data.SqlClient.SqlTransaction
        Get
            Return Transaction_
        End Get
        Set(ByVal obj As System.Data.SqlClient.SqlTransaction)
            Transaction_ = obj
        End Set
    End Property
    Public Property Connection() As System.Data.SqlClient.SqlConnection
        Get
            Return Connection_
        End Get
        Set(ByVal obj As System.Data.SqlClient.SqlConnection)
            Connection_ = obj
        End Set
    End Property
    ''' <summary>
    ''' Backing fields for the two properties, shared by all write methods of one instance.
    ''' </summary>
    Private Transaction_ As System.Data.SqlClient.SqlTransaction
    Private Connection_ As System.Data.SqlClient.SqlConnection

    ''' <summary>
    ''' The caller owns the connection and transaction and must commit or roll back; this class
    ''' never opens, commits or closes them.
    ''' </summary>
    Public Sub New(ByVal _Transaction As SqlClient.SqlTransaction, _
                   ByVal _Connection As SqlClient.SqlConnection)

        Me.Transaction_ = _Transaction
        Me.Connection_ = _Connection

    End Sub
    ''' <summary>
    ''' Leaves Connection_ and Transaction_ as Nothing, which is enough for the read methods but not
    ''' for any write until the properties are set.
    ''' </summary>
    Sub New()

    End Sub

    ''' <summary>
    ''' Returns True when the insert affected at least one row; the new row's RowID is not returned,
    ''' so a caller that needs it must look it up afterwards, for example with Get_RowID.
    ''' </summary>
    Public Function Insert_(ByVal RowName_ As String, _
                        ByVal AcceptLevel_ As Int32, _
                        ByVal RowDesc_ As String, _
                        ByVal UniqueIdentifierValue_ As String) As Boolean
        Insert_ = False
        Dim Cmd As New SqlClient.SqlCommand
        Try
            '---------------------------------------------------------------
            Dim CompanyRowID_ As Int32 = PublicVariables.CurrentCompanyInfo_.RowID
            ' FieldNames_ and Values_ are matched by position, so a new column must be added at
            ' the same index in both arrays; RowID is not supplied here.
            Dim FieldNames_ As Object() = {GN_Company_ID, RowName, _
                                           AcceptLevel, UniqueIdentifierValue, _
                                           RowDesc}
            Dim Values_ As Object() = {CompanyRowID_, RowName_, _
                                           AcceptLevel_, UniqueIdentifierValue_, _
                                           RowDesc_}
            '---------------------------------------------------------------
            Cmd = SQL_Builder.Build_Insert_Command(TableName_, FieldNames_, Values_)
            Cmd.Connection = Connection_
            Cmd.Transaction = Transaction_
            If Cmd.ExecuteNonQuery() > 0 Then Insert_ = True

        Catch ex As SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Insert_"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Insert_"
        Finally
            Cmd.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Changes only the name, description and level; GN_Company_ID and UniqueIdentifierValue keep
    ''' their stored values.
    ''' </summary>
    Public Function Update_(ByVal RowID_ As Int64, _
                            ByVal RowName_ As String, _
                            ByVal AcceptLevel_ As Int32, _
                            ByVal RowDesc_ As String) As Boolean
        Update_ = False
        Dim Cmd As New SqlClient.SqlCommand
        Try
            '-------------------------------------------------------------------------
            Dim FieldNames_ As Object() = {RowName, RowDesc, _
                                           AcceptLevel}
            Dim Values_ As Object() = {RowName_, RowDesc_, _
                                           AcceptLevel_}
            ' The row is matched by RowID alone, without a company filter; the WHERE text refers
            ' to @RowID, whose value is added after the builder returns.
            Cmd = SQL_Builder.Build_Update_Command(TableName_, FieldNames_, Values_, "(" & RowID & " = @" & RowID & ")")
            Cmd.Connection = Connection_
            Cmd.Transaction = Transaction_
            '-------------------------------------------------------------------------
            Cmd.Parameters.AddWithValue("@" & RowID, RowID_)
            ' False when no row has RowID_, as well as on error.
            If Cmd.ExecuteNonQuery() > 0 Then Update_ = True

        Catch ex As SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Update_"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Update_"
        Finally
            Cmd.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Deletes by RowID only; returns False when no row has that RowID or when the delete fails.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Int64) As Boolean
        Delete_ = False
        Dim Cmd As New SqlClient.SqlCommand
        Try

            Dim FieldNames_ As Object() = {RowID}
            Dim Values_ As Object() = {RowID_}
            Cmd = SQL_Builder.Build_Delete_Command(TableName_, FieldNames_, Values_)
            Cmd.Connection = Connection_
            Cmd.Transaction = Transaction_

            If Cmd.ExecuteNonQuery > 0 Then Delete_ = True

        Catch ex As SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Delete_"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Delete_"
        Finally
            Cmd.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Where_ and SortFileds_ are appended to the SQL as raw text, not as parameters, so they must
    ''' be valid T-SQL fragments that refer to columns of Q.
    ''' </summary>
    Public Function Select_All(ByVal Where_ As String, _
                               ByVal SortFileds_ As String) As DataTable
        Dim Ds As New DataSet
        Dim Da As New SqlClient.SqlDataAdapter
        Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Cmd As New SqlClient.SqlCommand
        Try
            Dim Sql As String = ""
            ' The company filter sits in the inner query, so rows of other companies are excluded
            ' whatever Where_ contains.
            Sql += "SELECT A.*" & vbCrLf
            Sql += "FROM AC_AcceptDocLevel A " & vbCrLf
            Sql += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            Sql += "" & vbCrLf

            Dim Sql_Final As String = ""
            ' READ UNCOMMITTED lets the query read without waiting for other transactions' locks,
            ' so it may return rows those transactions have not committed yet.
            Sql_Final += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Sql_Final += "SELECT * FROM " & vbCrLf
            ' Wrapping the query as derived table Q gives Where_ and ORDER BY one fixed set of
            ' column names to refer to.
            Sql_Final += "(" & Sql & ")Q" & vbCrLf
            ' (1=1) lets Where_ be empty or begin with AND; for example, Where_ = "AND
            ' (Q.AcceptLevel > 2)" yields WHERE (1=1) AND (Q.AcceptLevel > 2).
            Sql_Final += "WHERE (1=1) " & vbCrLf
            Sql_Final += Where_ & vbCrLf
            ' SortFileds_ must not be Nothing because Trim is called on it; a blank value leaves
            ' the rows in no particular order.
            If SortFileds_.Trim.Length > 0 Then
                Sql_Final += "ORDER BY " & SortFileds_ & vbCrLf
            End If
            Sql_Final += "" & vbCrLf

            Cn.Open()
            With Cmd
                .Connection = Cn
                .CommandType = System.Data.CommandType.Text
                .CommandText = Sql_Final
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
            End With
            Da.SelectCommand = Cmd
            Da.Fill(Ds)

        Catch ex As SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Select_All"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Select_All"
        Finally
            Cmd.Dispose()
            Da.Dispose()
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try
        ' When Fill failed or never ran, callers get an empty table with no columns instead of
        ' Nothing.
        If Ds.Tables.Count = 0 Then Return New DataTable
        Return Ds.Tables(0)
    End Function
    ''' <summary>
    ''' Unlike Select_All, this lookup is not limited to the current company and sets no isolation
    ''' level of its own.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Int64) As DataTable
        Dim Ds As New DataSet
        Dim Da As New SqlClient.SqlDataAdapter
        Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Cmd As New SqlClient.SqlCommand
        Try
            Cn.Open()
            Cmd = SQL_Builder.Build_SelectAll_Command(TableName_, _
                                                      "RowID = @RowID")
            Cmd.Connection = Cn
            '-------------------------------------------------
            Cmd.Parameters.AddWithValue("@RowID", RowID_)
            Da.SelectCommand = Cmd
            Da.Fill(Ds)

        Catch ex As SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
        Finally
            Cmd.Dispose()
            Da.Dispose()
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try
        If Ds.Tables.Count = 0 Then Return New DataTable
        Return Ds.Tables(0)
    End Function
    ''' <summary>
    ''' Returns the RowID of the current company's row at the given level, or -1 when there is no
    ''' such row or the query fails.
    ''' </summary>
    Public Function Get_RowID(ByVal AcceptLevel_ As Int32) As Int64
        Get_RowID = -1
        Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Cmd As New SqlClient.SqlCommand
        Try
            Dim SqlTxt As String = ""
            SqlTxt += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SqlTxt += "SELECT A.RowID " & vbCrLf
            SqlTxt += "FROM AC_AcceptDocLevel A" & vbCrLf
            SqlTxt += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SqlTxt += "AND (A.AcceptLevel = @AcceptLevel)" & vbCrLf
            SqlTxt += "" & vbCrLf

            Cn.Open()
            With Cmd
                .Connection = Cn
                .CommandType = System.Data.CommandType.Text
                .CommandText = SqlTxt
                With .Parameters
                    .AddWithValue("@AcceptLevel", AcceptLevel_)
                    .AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                End With
            End With
            ' ExecuteScalar returns the first column of the first row, or Nothing when no row
            ' matches; if several rows share the level, the query has no ORDER BY, so which RowID
            ' comes back is not fixed.
            Get_RowID = Validating.GetNumericValue(Cmd.ExecuteScalar, Decimal.MinusOne)

        Catch ex As SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Get_RowID"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Get_RowID"
        Finally
            Cmd = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Finds the row with the smallest AcceptLevel above the given one, for example the next
    ''' approval level after the current one.
    ''' </summary>
    Public Function Get_Next_AcceptLevel_RowID(ByVal Current_AcceptLevel_ As Int32) As Int64
        Get_Next_AcceptLevel_RowID = -1
        Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Cmd As New SqlClient.SqlCommand
        Try
            Dim SqlTxt As String = ""
            SqlTxt += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            ' The outer SELECT around the TOP 1 subquery always produces exactly one row, holding
            ' NULL when no higher level exists. With levels 1, 3 and 5 and a current level of 3,
            ' it returns the RowID of level 5; with a current level of 5, it returns NULL.
            SqlTxt += "SELECT (SELECT TOP 1 A.RowID " & vbCrLf
            SqlTxt += "FROM AC_AcceptDocLevel A" & vbCrLf
            SqlTxt += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SqlTxt += "AND (A.AcceptLevel > @AcceptLevel)" & vbCrLf
            ' Rows that share the same next level are separated by the lowest RowID, so the result
            ' is fixed.
            SqlTxt += "ORDER BY A.AcceptLevel, A.RowID)" & vbCrLf
            SqlTxt += "" & vbCrLf

            Cn.Open()
            With Cmd
                .Connection = Cn
                .CommandType = System.Data.CommandType.Text
                .CommandText = SqlTxt
                With .Parameters
                    .AddWithValue("@AcceptLevel", Current_AcceptLevel_)
                    .AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                End With
            End With
            Get_Next_AcceptLevel_RowID = Validating.GetNumericValue(Cmd.ExecuteScalar, Decimal.MinusOne)

        Catch ex As SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Get_Next_AcceptLevel_RowID"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Get_Next_AcceptLevel_RowID"
        Finally
            Cmd = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Starts at 1 so that a failed query still proposes the first level.
    ''' </summary>
    Public Function Get_New_AcceptLevel() As Int64
        Get_New_AcceptLevel = 1
        Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Cmd As New SqlClient.SqlCommand
        Try
            Dim SqlTxt As String = ""
            SqlTxt += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            ' ISNULL turns an empty company into 0 + 1 = 1; with levels 1, 2 and 4 the result is
            ' 5, so gaps are not reused.
            SqlTxt += "SELECT ISNULL(MAX(A.AcceptLevel),0) + 1" & vbCrLf
            SqlTxt += "FROM AC_AcceptDocLevel A" & vbCrLf
            SqlTxt += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SqlTxt += "" & vbCrLf

            Cn.Open()
            With Cmd
                .Connection = Cn
                .CommandType = System.Data.CommandType.Text
                .CommandText = SqlTxt
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
            End With
            Get_New_AcceptLevel = Validating.GetNumericValue(Cmd.ExecuteScalar, Decimal.One)

        Catch ex As SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Get_New_AcceptLevel"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Get_New_AcceptLevel"
        Finally
            Cmd = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Pass the edited row's RowID so that the row does not count against itself; for a new row,
    ''' pass a RowID that matches no row.
    ''' </summary>
    Public Function IsUnique_AcceptLevel(ByVal AcceptLevel_ As Int64, _
                                         ByVal RowID_ As Int64) As Boolean
        ' Also returned on error, so a failed check reads as "not unique" and blocks the save
        ' rather than allowing a duplicate.
        IsUnique_AcceptLevel = False
        Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Cmd As New SqlClient.SqlCommand
        Try
            Dim SqlTxt As String = ""
            SqlTxt += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SqlTxt += "SELECT COUNT(*) " & vbCrLf
            SqlTxt += "FROM AC_AcceptDocLevel A" & vbCrLf
            SqlTxt += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SqlTxt += "AND (A.AcceptLevel = @AcceptLevel)" & vbCrLf
            ' Excluding RowID_ lets an update keep its own level unchanged.
            SqlTxt += "AND (A.RowID <> @RowID)" & vbCrLf
            SqlTxt += "" & vbCrLf

            Cn.Open()
            With Cmd
                .Connection = Cn
                .CommandType = System.Data.CommandType.Text
                .CommandText = SqlTxt
                With .Parameters
                    .AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    .AddWithValue("@AcceptLevel", AcceptLevel_)
                    .AddWithValue("@RowID", RowID_)
                End With
            End With
            ' A count of 0 means no other row of this company uses the level.
            If CLng(Validating.GetNumericValue(Cmd.ExecuteScalar, Decimal.Zero)) = 0 Then
                IsUnique_AcceptLevel = True
            Else
                IsUnique_AcceptLevel = False
            End If

        Catch ex As SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "IsUnique_AcceptLevel"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "IsUnique_AcceptLevel"
        Finally
            Cmd = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Works like IsUnique_AcceptLevel but checks the name, also matching the two variants produced
    ''' by Validating.GetFarsi and Validating.GetArabic.
    ''' </summary>
    Public Function IsUnique_RowName(ByVal RowName_ As String, _
                                     ByVal RowID_ As Int64) As Boolean
        IsUnique_RowName = False
        Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Cmd As New SqlClient.SqlCommand
        Try
            Dim SqlTxt As String = ""
            SqlTxt += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SqlTxt += "SELECT COUNT(*) " & vbCrLf
            SqlTxt += "FROM AC_AcceptDocLevel A" & vbCrLf
            SqlTxt += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            ' A match on any of the three spellings counts as a duplicate, so names that differ
            ' only in the form those helpers change are treated as the same name.
            SqlTxt += "AND ((A.RowName = @RowName)" & vbCrLf
            SqlTxt += "OR (A.RowName = @RowName_Farsi)" & vbCrLf
            SqlTxt += "OR (A.RowName = @RowName_Arabic))" & vbCrLf
            SqlTxt += "AND (A.RowID <> @RowID)" & vbCrLf
            SqlTxt += "" & vbCrLf

            Cn.Open()
            With Cmd
                .Connection = Cn
                .CommandType = System.Data.CommandType.Text
                .CommandText = SqlTxt
                With .Parameters
                    .AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    .AddWithValue("@RowName", RowName_)
                    .AddWithValue("@RowName_Farsi", Validating.GetFarsi(RowName_))
                    .AddWithValue("@RowName_Arabic", Validating.GetArabic(RowName_))
                    .AddWithValue("@RowID", RowID_)
                End With
            End With
            ' Returns False on error as well, so a failed check also blocks the name.
            If CLng(Validating.GetNumericValue(Cmd.ExecuteScalar, Decimal.Zero)) = 0 Then
                IsUnique_RowName = True
            Else
                IsUnique_RowName = False
            End If

        Catch ex As SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "IsUnique_RowName"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "IsUnique_RowName"
        Finally
            Cmd = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try
    End Function
End Class
End Namespace
