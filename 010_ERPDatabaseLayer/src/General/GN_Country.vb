Imports System.Data.SqlClient
Imports System.Data.SqlTypes
Imports ERP_Common
Imports WelmeviaLibrary

Namespace General
    Public Class GN_Country
        ''' <summary>
        ''' Prefix for every Err_.ErrRutine value this class records; the method name is appended,
        ''' so a failed insert is logged as ERP_DatabaseLayer.General.GN_Country.Insert_.
        ''' </summary>
        Private Const ClassFullName_ As String = "ERP_DatabaseLayer.General.GN_Country."

        Public Const TableName_ As String = "GN_Country"

        Public Const RowID As String = "RowID"
        Public Const GN_Company_ID As String = "GN_Company_ID"
        Public Const GN_Language_ID As String = "GN_Language_ID"
        Public Const RowName As String = "RowName"
        Public Const RowNameEn As String = "RowNameEn"
        Public Const SortIndex As String = "SortIndex"
        Public Const CountryCallingCode As String = "CountryCallingCode"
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

#Region "Class Members"
        ''' <summary>
        ''' Only Insert_, Update_, Update_SortIndex and Delete_ run on this connection and
        ''' transaction. All select, lookup and uniqueness methods open their own connection from
        ''' CnString, so they run outside Transaction_.
        ''' </summary>
        Private Transaction_ As SqlTransaction
        Private Connection_ As SqlConnection
#End Region

#Region "Class Property"
        Public Property Transaction() As SqlTransaction
            Get
                Return Transaction_
            End Get
            Set(ByVal Value As SqlTransaction)
                Transaction_ = Value
            End Set
        End Property
        Public Property Connection() As SqlConnection
            Get
                Return Connection_
            End Get
            Set(ByVal Value As SqlConnection)
                Connection_ = Value
            End Set
        End Property
#End Region

#Region "Constructors"
        ''' <summary>
        ''' Lets several write calls share one caller-owned connection and transaction. This class
        ''' sets them on each command but never opens, commits or closes them.
        ''' </summary>
        Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
            Transaction_ = _Transaction
            Connection_ = _Connection
        End Sub
        ''' <summary>
        ''' Leaves Connection_ and Transaction_ as Nothing. Set the Connection and Transaction
        ''' properties before calling a write method. Otherwise ExecuteNonQuery throws, the general
        ''' Catch records the error, and the method returns False.
        ''' </summary>
        Public Sub New()

        End Sub
#End Region

#Region "CRUD Members"
        ''' <summary>
        ''' Inserts one country row for the current company and returns True once ExecuteNonQuery
        ''' completes, whatever row count it reports. Any exception is recorded in Err_ and not
        ''' rethrown, so callers must check the False result and read Err_.
        ''' </summary>
        Public Function Insert_(ByVal GN_Language_ID_ As Object, ByVal RowName_ As String, _
                        ByVal RowNameEn_ As String, ByVal SortIndex_ As Decimal, _
                        ByVal CountryCallingCode_ As String, ByVal RowDesc_ As String, _
                        ByVal UniqueIdentifierValue_ As String) As Boolean

            ' The function starts as False, so any path that reaches a Catch returns False.
            Insert_ = False
            Dim cms As New SqlCommand
            Try
                ' -1 means no language. It is swapped for DBNull.Value so the column is written as
                ' NULL; any other value, e.g. 3, is stored as given.
                If GN_Language_ID_ = -1 Then GN_Language_ID_ = DBNull.Value
                ' UserID actually receives CurrentCompanyInfo_.RowID and fills GN_Company_ID.
                ' UserName receives CurrentUserInfo_.RowID and fills InsertedBy.
                Dim UserID As Integer = CurrentCompanyInfo_.RowID
                Dim UserName As Integer = CurrentUserInfo_.RowID
                Dim FDateInsert_ As String = FarsiDate.strFarsiDate
                Dim FTimeInsert_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()
                '-----------------------------
                Dim fds() As Object = {GN_Company_ID, GN_Language_ID, RowName, RowNameEn, SortIndex, CountryCallingCode _
                                       , RowDesc, InsertedBy, FDateInsert, FTimeInsert _
                                        , UniqueIdentifierValue}
                ' Must stay parallel to fds, with the same length (11) and order. Each value is
                ' paired by position with the column name at the same index, so inserting a column
                ' in one array alone shifts every later pairing.
                Dim values() As Object = {UserID, GN_Language_ID_, RowName_, RowNameEn_, SortIndex_, CountryCallingCode_ _
                                          , RowDesc_, UserName, FDateInsert_, FTimeInsert_ _
                                          , UniqueIdentifierValue_}
                '------------------------
                cms = WelmeviaSQL.SQL_Builder.Build_Insert_Command(TableName_, fds, values)
                ' Build_Insert_Command returns a command without a connection. It is attached here
                ' to the shared connection and transaction, so the insert commits or rolls back
                ' with the caller's other work.
                cms.Connection = Connection_
                cms.Transaction = Transaction_
                cms.ExecuteNonQuery()
                '-------------------------------
                Insert_ = True
            Catch SqlExp As SqlException
                Err_.ErrDesc = SqlExp.Message
                ' For SQL errors, ErrNumber joins the VB Err.Number and SqlException.ErrorCode
                ' with a slash. For other exceptions it holds only Err.Number.
                Err_.ErrNumber = CType(Err.Number, String) & "/" & CType(SqlExp.ErrorCode, String)
                Err_.ErrRutine = ClassFullName_ & "Insert_"
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = CType(Err.Number, String)
                Err_.ErrRutine = ClassFullName_ & "Insert_"
            Finally
                ' Disposes whichever command cms holds at this point: the builder's command if it
                ' was reached, otherwise the one created on entry.
                cms.Dispose()
            End Try
        End Function

        ''' <summary>
        ''' Rewrites the editable fields of the row with RowID_ and stamps the updater, date, time,
        ''' server time and version. GN_Company_ID, InsertedBy and UniqueIdentifierValue are left as
        ''' they were. Returns True only if at least one row was affected, so a RowID_ that matches
        ''' nothing returns False without recording an error.
        ''' </summary>
        Public Function Update_(ByVal RowID_ As Int64, ByVal GN_Language_ID_ As Object, ByVal RowName_ As String, _
                        ByVal RowNameEn_ As String, ByVal SortIndex_ As Decimal, _
                        ByVal CountryCallingCode_ As String, ByVal RowDesc_ As String, ByVal IsActive_ As Boolean) As Boolean

            Update_ = False
            Dim cms As New SqlCommand
            Try
                ' Same -1 to NULL rule as Insert_.
                If GN_Language_ID_ = -1 Then GN_Language_ID_ = DBNull.Value
                Dim UserID_ As Integer = CurrentUserInfo_.RowID
                Dim FDateUpdate_ As String = FarsiDate.strFarsiDate
                Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()
                ' These two values are SQL expressions marked with the <<Sql_Keyword>> prefix, not
                ' data values. The server computes GETDATE() and increments RowUpdateVersion by
                ' one in the same statement, e.g. version 4 becomes 5.
                Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
                Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "
                '-----------------------------
                Dim fds() As Object = {IsActive, RowName, RowNameEn, SortIndex, GN_Language_ID, CountryCallingCode _
                                       , RowDesc, UpdatedBy, FDateUpdate, FTimeUpdate _
                                        , UpdateServerDateTime, RowUpdateVersion}
                ' Must stay parallel to fds: twelve entries, matched by position.
                Dim values() As Object = {IsActive_, RowName_, RowNameEn_, SortIndex_, GN_Language_ID_, CountryCallingCode_ _
                                          , RowDesc_, UserID_, FDateUpdate_, FTimeUpdate_ _
                                          , UpdateServerDateTime_, RowUpdateVersion_}
                '------------------------
                cms = WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, fds, values, "(RowID = @RowID)")
                cms.Connection = Connection_
                cms.Transaction = Transaction_

                ' The WHERE text given to the builder refers to @RowID, so the parameter has to be
                ' added before the command executes.
                cms.Parameters.AddWithValue("@RowID", RowID_)

                ' A row count of zero means no row had that RowID; the result stays False and Err_
                ' is not touched.
                If cms.ExecuteNonQuery() > 0 Then
                    Update_ = True
                End If
                '----------------------------
            Catch SqlExp As SqlException
                Err_.ErrDesc = SqlExp.Message
                Err_.ErrNumber = CType(Err.Number, String) & "/" & CType(SqlExp.ErrorCode, String)
                Err_.ErrRutine = ClassFullName_ & "Update_"
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = CType(Err.Number, String)
                Err_.ErrRutine = ClassFullName_ & "Update_"
            Finally
                cms.Dispose()
            End Try
        End Function

        ''' <summary>
        ''' Changes only SortIndex for one row and leaves UpdatedBy, the update stamps and
        ''' RowUpdateVersion unchanged. Renumbering several rows takes one call per row, and the
        ''' calls share Transaction_ when one is set.
        ''' </summary>
        Public Function Update_SortIndex(ByVal RowID_ As Int64, ByVal SortIndex_ As Decimal) As Boolean
            Update_SortIndex = False
            Dim cms As New SqlCommand
            Try
                '-----------------------------
                Dim fds() As Object = {SortIndex}
                Dim values() As Object = {SortIndex_}
                '------------------------
                cms = WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, fds, values, "(RowID = @RowID)")
                cms.Connection = Connection_
                cms.Transaction = Transaction_

                cms.Parameters.AddWithValue("@RowID", RowID_)

                ' True only when a row with RowID_ existed; a missing row gives False with no Err_
                ' entry.
                If cms.ExecuteNonQuery() > 0 Then
                    Update_SortIndex = True
                End If
                '----------------------------
            Catch SqlExp As SqlException
                Err_.ErrDesc = SqlExp.Message
                Err_.ErrNumber = CType(Err.Number, String) & "/" & CType(SqlExp.ErrorCode, String)
                Err_.ErrRutine = ClassFullName_ & "Update_SortIndex"
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = CType(Err.Number, String)
                Err_.ErrRutine = ClassFullName_ & "Update_SortIndex"
            Finally
                cms.Dispose()
            End Try
        End Function

        ''' <summary>
        ''' Deletes by RowID alone, with no company filter. Returns True only if a row was removed,
        ''' so deleting an already-missing row returns False and leaves Err_ as it was.
        ''' </summary>
        Public Function Delete_(ByVal RowID_ As Int64) As Boolean
            Delete_ = False
            Dim cms As New SqlCommand
            Try
                '-----------------------------
                Dim fds() As Object = {RowID}
                ' A single field/value pair; the delete builder uses these as the match condition.
                Dim values() As Object = {RowID_}
                '------------------------
                cms = WelmeviaSQL.SQL_Builder.Build_Delete_Command(TableName_, fds, values)
                cms.Connection = Connection_
                cms.Transaction = Transaction_
                If cms.ExecuteNonQuery() > 0 Then
                    Delete_ = True
                End If
                '----------------------------
            Catch SqlExp As SqlException
                Err_.ErrDesc = SqlExp.Message
                Err_.ErrNumber = CType(Err.Number, String) & "/" & CType(SqlExp.ErrorCode, String)
                Err_.ErrRutine = ClassFullName_ & "Delete_"
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = CType(Err.Number, String)
                Err_.ErrRutine = ClassFullName_ & "Delete_"
            Finally
                cms.Dispose()
            End Try
        End Function

#End Region

#Region " Select Members "
        ''' <summary>
        ''' Returns every column of the row with RowID_, read on a fresh connection outside
        ''' Transaction_. When no row matches, the result is a table with zero rows, which CanEdit
        ''' and CanDelete rely on. Unlike the write methods, errors are recorded in Err_ and then
        ''' rethrown.
        ''' </summary>
        Public Function Select_By_RowID(ByVal RowID_ As Int64) As DataTable
            Dim ds As New DataSet
            Dim da As New SqlDataAdapter
            Dim cn As New SqlConnection(CnString)
            Dim cms As New SqlCommand
            Try
                cn.Open()
                ' No company filter here, so a RowID belonging to another company is still
                ' returned.
                cms = WelmeviaSQL.SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
                cms.Connection = cn
                cms.Parameters.AddWithValue("@RowID", RowID_)
                da.SelectCommand = cms
                da.Fill(ds)
            Catch SqlExp As SqlException
                Err_.ErrDesc = SqlExp.Message
                Err_.ErrNumber = CType(Err.Number, String) & "/" & CType(SqlExp.ErrorCode, String)
                Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
                Throw
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = CType(Err.Number, String)
                Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
                Throw
            Finally
                cms.Dispose()
                da.Dispose()
                If cn.State = ConnectionState.Open Then cn.Close()
            End Try
            ' Reached only when Fill succeeded, because every Catch rethrows.
            Return ds.Tables(0)
        End Function

        ''' <summary>
        ''' Lists the current company's countries filtered by active state, with display names for
        ''' the language, the inserter and the updater. Where_ and SortFileds_ are raw SQL fragments
        ''' applied to the outer query.
        ''' </summary>
        Public Function Select_All(ByVal IsActive_ As ERP_Common.Enums.IsActive, ByVal Where_ As String _
                              , ByVal SortFileds_ As String) As DataTable
            Dim ds As New DataSet
            Dim da As New SqlDataAdapter
            Dim cn As New SqlConnection(CnString)
            Dim cms As New SqlCommand
            Try
                '---------------------
                Dim StrIsActive As String = ""
                ' An IsActive_ value outside the three cases leaves StrIsActive empty, which
                ' behaves like All.
                Select Case IsActive_
                    Case Enums.IsActive.All
                        StrIsActive = ""
                    Case Enums.IsActive.IsActive
                        StrIsActive = "and (A.IsActive=1)"
                    Case Enums.IsActive.IsDeActive
                        StrIsActive = "and (A.IsActive=0)"
                End Select
                '-------------------------------------
                Dim SqlStr As String = ""
                ' The LEFT JOINs keep rows whose language or user is missing, with a NULL name.
                ' Each looked-up name gets the _N suffix, e.g. GN_Language_ID_N, InsertedBy_N and
                ' UpdatedBy_N. The company comes from a parameter, not from the text.
                SqlStr = _
                 "SELECT A.*" & vbNewLine & _
                 ",L.RowName AS " & GN_Language_ID & "_N" & vbNewLine & _
                 ",U1.RowName AS " & InsertedBy & "_N" & vbNewLine & _
                 ",U2.RowName AS " & UpdatedBy & "_N" & vbNewLine & _
                 "FROM " & TableName_ & " A " & vbNewLine & _
                 "LEFT JOIN GN_Language L ON A." & GN_Language_ID & " = L.RowID" & vbNewLine & _
                 "LEFT JOIN SC_UserInfo U1 ON A." & InsertedBy & " = U1.RowID" & vbNewLine & _
                 "LEFT JOIN SC_UserInfo U2 ON A." & UpdatedBy & " = U2.RowID" & vbNewLine & _
                 "WHERE (1=1)" & vbNewLine & _
                 "AND (A." & GN_Company_ID & " = @" & GN_Company_ID & ")" & vbNewLine & _
                StrIsActive & vbNewLine
                '--------------------
                Dim strCms As String = ""
                ' Runs the batch at READ UNCOMMITTED, so rows still uncommitted in other
                ' transactions can appear in the result.
                strCms &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
                '----------------------
                strCms &= "SELECT * FROM " & vbNewLine
                ' Wrapping the joined query as derived table Q lets Where_ and SortFileds_ refer
                ' to the _N alias columns by name, which the inner WHERE could not.
                strCms &= "(" & SqlStr & ")Q" & vbNewLine
                strCms &= "WHERE (1=1) " & vbNewLine
                ' Inserted verbatim after WHERE (1=1), so a non-empty Where_ must begin with AND
                ' or OR, e.g. "AND (RowNameEn LIKE 'A%')". An empty string adds no filter.
                strCms &= Where_ & vbNewLine
                ' SortFileds_ must not be Nothing, because Trim would throw. Blank or whitespace
                ' falls back to SortIndex ascending.
                If SortFileds_.Trim.Length > 0 Then
                    strCms &= "ORDER BY " & SortFileds_ & vbNewLine
                Else
                    strCms &= "ORDER BY " & SortIndex & " ASC" & vbNewLine
                End If
                strCms &= vbNewLine
                '-----------------------------
                cn.Open()
                cms.Connection = cn
                cms.CommandType = CommandType.Text
                cms.CommandText = strCms
                ' Filters to CurrentCompanyInfo_.RowID when the query runs, so the same instance
                ' follows a change of current company.
                cms.Parameters.AddWithValue("@" & GN_Company_ID, CurrentCompanyInfo_.RowID)
                '--------------------------
                da.SelectCommand = cms
                da.Fill(ds)
                '--------------------------
            Catch SqlExp As SqlException
                Err_.ErrDesc = SqlExp.Message
                Err_.ErrNumber = CType(Err.Number, String) & "/" & CType(SqlExp.ErrorCode, String)
                Err_.ErrRutine = ClassFullName_ & "Select_All"
                Throw
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = CType(Err.Number, String)
                Err_.ErrRutine = ClassFullName_ & "Select_All"
                Throw
            Finally
                cms.Dispose()
                da.Dispose()
                If cn.State = ConnectionState.Open Then cn.Close()
            End Try
            Return ds.Tables(0)
        End Function

        ''' <summary>
        ''' Same filtering, isolation and Where_/SortFileds_ handling as Select_All, but returns
        ''' only RowID and SortIndex. Where_ and SortFileds_ can therefore refer only to those two
        ''' columns.
        ''' </summary>
        Public Function Select_RowIDsFor_RenumberSortIndex(ByVal IsActive_ As ERP_Common.Enums.IsActive, ByVal Where_ As String _
                              , ByVal SortFileds_ As String) As DataTable
            Dim ds As New DataSet
            Dim da As New SqlDataAdapter
            Dim cn As New SqlConnection(CnString)
            Dim cms As New SqlCommand
            Try
                '---------------------
                Dim StrIsActive As String = ""
                Select Case IsActive_
                    Case Enums.IsActive.All
                        StrIsActive = ""
                    Case Enums.IsActive.IsActive
                        StrIsActive = "and (A.IsActive=1)"
                    Case Enums.IsActive.IsDeActive
                        StrIsActive = "and (A.IsActive=0)"
                End Select
                '-------------------------------------
                Dim SqlStr As String = ""
                ' The user joins stay in the FROM clause although none of their columns are
                ' selected.
                SqlStr = _
                 "SELECT A.RowID, A." & SortIndex & " " & vbNewLine & _
                 "FROM " & TableName_ & " A " & vbNewLine & _
                 "LEFT JOIN SC_UserInfo U1 ON A." & InsertedBy & " = U1.RowID" & vbNewLine & _
                 "LEFT JOIN SC_UserInfo U2 ON A." & UpdatedBy & " = U2.RowID" & vbNewLine & _
                 "WHERE (1=1)" & vbNewLine & _
                 "AND (A." & GN_Company_ID & " = @" & GN_Company_ID & ")" & vbNewLine & _
                StrIsActive & vbNewLine
                '--------------------
                Dim strCms As String = ""
                strCms &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
                '----------------------
                strCms &= "SELECT * FROM " & vbNewLine
                strCms &= "(" & SqlStr & ")Q" & vbNewLine
                strCms &= "WHERE (1=1) " & vbNewLine
                strCms &= Where_ & vbNewLine
                If SortFileds_.Trim.Length > 0 Then
                    strCms &= "ORDER BY " & SortFileds_ & vbNewLine
                Else
                    strCms &= "ORDER BY " & SortIndex & " ASC" & vbNewLine
                End If
                strCms &= vbNewLine
                '-----------------------------
                cn.Open()
                cms.Connection = cn
                cms.CommandType = CommandType.Text
                cms.CommandText = strCms
                cms.Parameters.AddWithValue("@" & GN_Company_ID, CurrentCompanyInfo_.RowID)
                '--------------------------
                da.SelectCommand = cms
                da.Fill(ds)
                '--------------------------
            Catch SqlExp As SqlException
                Err_.ErrDesc = SqlExp.Message
                Err_.ErrNumber = CType(Err.Number, String) & "/" & CType(SqlExp.ErrorCode, String)
                ' Errors from this method are recorded under the routine name Select_RowIDs, not
                ' the full method name.
                Err_.ErrRutine = ClassFullName_ & "Select_RowIDs"
                Throw
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = CType(Err.Number, String)
                Err_.ErrRutine = ClassFullName_ & "Select_RowIDs"
                Throw
            Finally
                cms.Dispose()
                da.Dispose()
                If cn.State = ConnectionState.Open Then cn.Close()
            End Try
            Return ds.Tables(0)
        End Function

        ''' <summary>
        ''' Returns the next free SortIndex for the current company: one more than the current
        ''' maximum, e.g. a maximum of 7 gives 8. With no rows, ISNULL turns the NULL maximum into 0
        ''' and the result is 1. Errors are recorded but not rethrown, and the result is then 1.
        ''' </summary>
        Public Function Get_New_SortIndex() As Decimal
            Dim Value As Int64 = 1
            Dim cn As New SqlConnection(CnString)
            Dim cms As New SqlCommand
            Try
                Dim SqlStr As String = ""
                SqlStr &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
                ' The MAX is taken across all the company's rows, active or not, so a new row
                ' sorts after deactivated ones too.
                SqlStr &= "SELECT ISNULL(MAX(A.SortIndex),0) + 1" & vbNewLine
                SqlStr &= "FROM " & TableName_ & " A" & vbNewLine
                SqlStr &= "WHERE (A." & GN_Company_ID & " = @" & GN_Company_ID & ")" & vbNewLine
                SqlStr &= vbNewLine

                cn.Open()
                cms.Connection = cn
                cms.CommandType = CommandType.Text
                cms.CommandText = SqlStr
                '-------------
                cms.Parameters.AddWithValue("@" & GN_Company_ID, CurrentCompanyInfo_.RowID)
                '-------------
                Value = WelmeviaValidation.Validating.GetNumericValue(cms.ExecuteScalar(), 1)

            Catch SqlExp As SqlException
                Err_.ErrDesc = SqlExp.Message
                Err_.ErrNumber = CType(Err.Number, String) & "/" & CType(SqlExp.ErrorCode, String)
                Err_.ErrRutine = ClassFullName_ & "Get_New_SortIndex"
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = CType(Err.Number, String)
                Err_.ErrRutine = ClassFullName_ & "Get_New_SortIndex"
            Finally
                cms = Nothing
                If cn.State = ConnectionState.Open Then cn.Close()
            End Try

            ' Value is held as Int64 and widened to Decimal to match the SortIndex parameter type
            ' used by Insert_ and Update_.
            Return CType(Value, Decimal)
        End Function

        ''' <summary>
        ''' Reads the stored language of one row on its own connection. -1 is both the default
        ''' handed to GetNumericValue and the value left after an error, the same sentinel that
        ''' Insert_ and Update_ write as NULL.
        ''' </summary>
        Public Function Get_GN_Language_ID(ByVal RowID_ As Int64) As Int64
            Dim Value As Int64 = -1
            Dim cn As New SqlConnection(CnString)
            Dim cms As New SqlCommand
            Try
                Dim SqlStr As String = ""
                SqlStr &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
                SqlStr &= "SELECT A." & GN_Language_ID & " " & vbNewLine
                SqlStr &= "FROM " & TableName_ & " A" & vbNewLine
                SqlStr &= "WHERE (A." & RowID & " = @" & RowID & ")" & vbNewLine
                SqlStr &= vbNewLine

                cn.Open()
                cms.Connection = cn
                ' CommandTimeout is in seconds; 2000 allows a very long wait before a timeout
                ' SqlException is recorded.
                cms.CommandTimeout = 2000
                cms.CommandType = CommandType.Text
                cms.CommandText = SqlStr
                '-------------
                cms.Parameters.AddWithValue("@" & RowID, RowID_)
                '-------------
                Value = WelmeviaValidation.Validating.GetNumericValue(cms.ExecuteScalar(), -1)

            Catch SqlExp As SqlException
                Err_.ErrDesc = SqlExp.Message
                Err_.ErrNumber = CType(Err.Number, String) & "/" & CType(SqlExp.ErrorCode, String)
                Err_.ErrRutine = ClassFullName_ & "Get_GN_Language_ID"
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = CType(Err.Number, String)
                Err_.ErrRutine = ClassFullName_ & "Get_GN_Language_ID"
            Finally
                cms = Nothing
                If cn.State = ConnectionState.Open Then cn.Close()
            End Try

            Return CType(Value, Int64)
        End Function

        ''' <summary>
        ''' Returns the calling code of one row. An empty string comes from the GetStringValue
        ''' default or from an error, so a caller cannot tell a failure from a missing value without
        ''' checking Err_.
        ''' </summary>
        Public Function Get_CountryCallingCode(ByVal RowID_ As Int64) As String
            Dim Value As String = ""
            Dim cn As New SqlConnection(CnString)
            Dim cms As New SqlCommand
            Try
                Dim SqlStr As String = ""
                SqlStr &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
                SqlStr &= "SELECT A." & CountryCallingCode & " " & vbNewLine
                SqlStr &= "FROM " & TableName_ & " A" & vbNewLine
                SqlStr &= "WHERE (A." & RowID & " = @" & RowID & ")" & vbNewLine
                SqlStr &= vbNewLine

                cn.Open()
                cms.Connection = cn
                cms.CommandTimeout = 2000
                cms.CommandType = CommandType.Text
                cms.CommandText = SqlStr
                '-------------
                cms.Parameters.AddWithValue("@" & RowID, RowID_)
                '-------------
                Value = WelmeviaValidation.Validating.GetStringValue(cms.ExecuteScalar(), "")

            Catch SqlExp As SqlException
                Err_.ErrDesc = SqlExp.Message
                Err_.ErrNumber = CType(Err.Number, String) & "/" & CType(SqlExp.ErrorCode, String)
                Err_.ErrRutine = ClassFullName_ & "Get_CountryCallingCode"
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = CType(Err.Number, String)
                Err_.ErrRutine = ClassFullName_ & "Get_CountryCallingCode"
            Finally
                cms = Nothing
                If cn.State = ConnectionState.Open Then cn.Close()
            End Try

            Return Value
        End Function
#End Region

#Region "Other Members"
        ''' <summary>
        ''' Returns True when no other row of the current company has this name. A match counts if
        ''' RowName equals the input as typed or either of its GetFarsi and GetArabic forms. Errors
        ''' leave the result False, the same as a duplicate.
        ''' </summary>
        Public Function IsUnique_RowName(ByVal RowName_ As String, ByVal RowID_ As Int64) As Boolean
            'NOTE: this function depends on RowName_ and GN_Company_ID record filed

            IsUnique_RowName = False

            Dim cn As New SqlConnection(CnString)
            Dim cms As New SqlCommand
            Try
                Dim SqlStr As String = ""
                SqlStr &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
                SqlStr &= "SELECT COUNT(*) " & vbNewLine
                SqlStr &= "FROM " & TableName_ & " A" & vbNewLine
                SqlStr &= "WHERE (A." & GN_Company_ID & " = @" & GN_Company_ID & ")" & vbNewLine
                ' The three-way OR is bracketed so that the company and RowID conditions apply to
                ' all three name forms.
                SqlStr &= "AND ((A." & RowName & " = @" & RowName & ")" & vbNewLine
                SqlStr &= "OR (A." & RowName & " = @RowName_Farsi)" & vbNewLine
                SqlStr &= "OR (A." & RowName & " = @RowName_Arabic))" & vbNewLine
                ' Excludes the row being edited, so saving a row under its unchanged name still
                ' counts as unique. For a new row, pass a RowID_ that matches no existing row.
                SqlStr &= "AND (A." & RowID & " <> @" & RowID & ")" & vbNewLine
                SqlStr &= vbNewLine

                cn.Open()
                cms.Connection = cn
                cms.CommandTimeout = 2000
                cms.CommandType = CommandType.Text
                cms.CommandText = SqlStr
                '-------------
                With cms
                    .Parameters.AddWithValue("@" & GN_Company_ID, CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@" & RowName, RowName_)
                    ' Both converted forms are computed from RowName_ before the query runs. If a
                    ' conversion returns the input unchanged, the duplicate OR term simply matches
                    ' the same rows.
                    .Parameters.AddWithValue("@RowName_Farsi", WelmeviaValidation.Validating.GetFarsi(RowName_))
                    .Parameters.AddWithValue("@RowName_Arabic", WelmeviaValidation.Validating.GetArabic(RowName_))
                    .Parameters.AddWithValue("@" & RowID, RowID_)
                End With
                ' COUNT(*) is zero only when no other row in the company matches any of the three
                ' forms.
                If CLng(WelmeviaValidation.Validating.GetNumericValue(cms.ExecuteScalar(), 0)) = 0 Then
                    IsUnique_RowName = True
                Else
                    IsUnique_RowName = False
                End If
                '-------------
            Catch SqlExp As SqlException
                Err_.ErrDesc = SqlExp.Message
                Err_.ErrNumber = CType(Err.Number, String) & "/" & CType(SqlExp.ErrorCode, String)
                Err_.ErrRutine = ClassFullName_ & "IsUnique_RowName"
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = CType(Err.Number, String)
                Err_.ErrRutine = ClassFullName_ & "IsUnique_RowName"
            Finally
                cms = Nothing
                If cn.State = ConnectionState.Open Then cn.Close()
            End Try
        End Function
#End Region

#Region "Security Members"
        ''' <summary>
        ''' Allows an edit only when the row still exists; no other condition is checked. Err_ is
        ''' cleared first, so a True result leaves no stale message. A database error inside
        ''' Select_By_RowID is rethrown out of this method rather than turned into False.
        ''' </summary>
        Public Function CanEdit(ByVal RowID_ As Int64, ByVal IsShowErrMsg_ As Boolean) As Boolean
            CanEdit = False
            Err_.ClearErr()
            If Select_By_RowID(RowID_).Rows.Count = 0 Then
                ' Sets a fixed not-found message for the edit case; it is displayed only when
                ' IsShowErrMsg_ is True.
                Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
            Else
                CanEdit = True
            End If
            ' Err_.MsgErr is reached only on refusal and only when the caller asked for a message,
            ' so callers checking silently can read Err_.ErrDesc themselves.
            If CanEdit = False And IsShowErrMsg_ = True Then
                Err_.MsgErr()
            End If
        End Function

        ''' <summary>
        ''' Mirrors CanEdit for deletion, with an existence check only and a delete-specific
        ''' message. Like CanEdit, it rethrows database errors from Select_By_RowID.
        ''' </summary>
        Public Function CanDelete(ByVal RowID_ As Int64, ByVal IsShowErrMsg_ As Boolean) As Boolean
            CanDelete = False
            Err_.ClearErr()
            If Select_By_RowID(RowID_).Rows.Count = 0 Then
                Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
            Else
                CanDelete = True
            End If
            ' Shows the message only when the row is missing and the caller passed IsShowErrMsg_
            ' as True.
            If CanDelete = False And IsShowErrMsg_ = True Then
                Err_.MsgErr()
            End If
        End Function
#End Region

    End Class
End Namespace
