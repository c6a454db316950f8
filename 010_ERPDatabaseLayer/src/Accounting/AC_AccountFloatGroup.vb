Imports System.Data.SqlClient

Imports ERP_Common

Namespace Accounting
''' <summary>
''' Data access for the AC_AccountFloatGroup table. Write methods run on a connection and
''' transaction the caller supplies. Read methods each open their own connection from
''' PublicVariables.CnString, so they run outside that transaction. Most queries are limited to the
''' company in PublicVariables.CurrentCompanyInfo_.
''' </summary>
Public Class AC_AccountFloatGroup
    ''' <summary>
    ''' This constructor leaves Transaction_ and Connection_ as Nothing. Set the Connection and
    ''' Transaction properties before calling Insert_, Update_ or Delete_. A command with no
    ''' connection fails with an exception that those methods do not catch.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' The ErrRutine value written into PublicVariables.Err_ starts with this prefix.
    ''' Get_RowID_By_FixRecordID and Get_IsFixRecord add their own method name to it, while
    ''' Get_New_RowCode and Get_MAX_RowCode use it alone.
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Accounting.AC_AccountFloatGroup."

#Region "Column Name Constant"

    ''' <summary>
    ''' These constants are passed to the SQL builder in the Fields_ arrays and can also be used by
    ''' callers, so each value must match the real column name exactly. A renamed column must be
    ''' changed here to keep inserts and updates working.
    ''' </summary>
    Public Const TableName_ As String = "AC_AccountFloatGroup"
    Public Const RowID As String = "RowID"
    Public Const GN_Company_ID As String = "GN_Company_ID"
    Public Const RowCode As String = "RowCode"
    Public Const RowCodeSort As String = "RowCodeSort"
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
    Public Const IsFixRecord As String = "IsFixRecord"
    Public Const FixRecordID As String = "FixRecordID"

#End Region

#Region "Transaction Proccess"

    ''' <summary>
    ''' Transaction_ and Connection_ are shared by Insert_, Update_ and Delete_; this class never
    ''' opens, commits, rolls back or closes them, so their lifetime belongs to whoever sets them.
    ''' </summary>
    Private Transaction_ As System.Data.SqlClient.SqlTransaction
    Private Connection_ As SqlConnection
    Public Property Transaction() As System.Data.SqlClient.SqlTransaction
        Get
            Return Transaction_
        End Get
        Set(ByVal Value As System.Data.SqlClient.SqlTransaction)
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
    ''' <summary>
    ''' Use this constructor for write work: both the transaction and its connection are stored
    ''' here. The transaction has to belong to this same connection, because a command given a
    ''' transaction from another connection fails in SqlClient.
    ''' </summary>
    Public Sub New(ByVal _Transaction As System.Data.SqlClient.SqlTransaction, ByVal _Connection As SqlConnection)
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub

#End Region

#Region "Insert , Update , Delete"

    ''' <summary>
    ''' Adds one row for the current company and user and returns True only if the database reports
    ''' at least one affected row.
    ''' </summary>
    Public Function Insert_(ByVal RowCode_ As String, _
                            ByVal RowName_ As String, _
                            ByVal RowDesc_ As String, _
                            ByVal UniqueIdentifierValue_ As String) As Boolean

        Dim Result As Boolean = False
        Dim Comm_Insert As New SqlCommand

        Try
            ' The company and the inserting user come from the logged-in session in
            ' PublicVariables, not from the caller. The same row data therefore lands under
            ' whichever company is current at call time.
            Dim GN_Company_ID_ As Integer = PublicVariables.CurrentCompanyInfo_.RowID
            ' RowCodeSort is derived from RowCode with the argument 10 and stored beside it.
            ' Get_MAX_RowCode orders on this column, so it must be written whenever RowCode is
            ' written.
            Dim RowCodeSort_ As String = ERP_Common.Common.Common.GetRowCodeSort(RowCode_, 10)
            Dim InsertedBy_ As Integer = PublicVariables.CurrentUserInfo_.RowID
            Dim FDateInsert_ As String = WelmeviaLibrary.FarsiDate.strFarsiDate
            Dim FTimeInsert_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()

            ' Fields_ and Values_ are parallel arrays: the nth column name takes the nth value. A
            ' new column must be added to both at the same position. IsActive, IsFixRecord,
            ' FixRecordID, InsertServerDateTime and RowUpdateVersion get no value from this
            ' insert.
            Dim Fields_ As Object() = {GN_Company_ID, _
                                       RowCode, _
                                       RowCodeSort, _
                                       RowName, _
                                       RowDesc, _
                                       UniqueIdentifierValue, _
                                       InsertedBy, _
                                       FDateInsert, _
                                       FTimeInsert}
            Dim Values_ As Object() = {GN_Company_ID_, _
                                       RowCode_, _
                                       RowCodeSort_, _
                                       RowName_, _
                                       RowDesc_, _
                                       UniqueIdentifierValue_, _
                                       InsertedBy_, _
                                       FDateInsert_, _
                                       FTimeInsert_}

            ' The builder returns a new command, which replaces the one created at declaration.
            ' The Finally block then disposes whichever command the variable holds at that point.
            Comm_Insert = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Insert_Command(AC_AccountFloatGroup.TableName_, Fields_, Values_)
            Comm_Insert.Connection = Connection_
            ' If the connection has a pending local transaction, SqlClient refuses to execute a
            ' command that is not enlisted in it. Assigning Transaction_ here keeps the insert
            ' inside the caller's unit of work.
            Comm_Insert.Transaction = Transaction_

            Dim RowsAffected As Integer = Comm_Insert.ExecuteNonQuery()
            If RowsAffected > 0 Then
                Result = True
            End If

        Catch sql_Err As System.Data.SqlClient.SqlException
            ' A SqlException is shown to the user as a message and the method returns False. Any
            ' other exception is not caught here and propagates after the command is disposed.
            WelmeviaLibrary.Msg.ErrSql(WelmeviaLibrary.Msg.GetFarsiException(sql_Err))
        Finally
            Comm_Insert.Dispose()
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Rewrites the editable columns of the row with RowID_ and returns True when at least one row
    ''' was affected. If no row has that ID, zero rows change and the result is False.
    ''' </summary>
    Public Function Update_(ByVal RowID_ As Int64, _
                            ByVal RowCode_ As String, _
                            ByVal RowName_ As String, _
                            ByVal RowDesc_ As String, _
                            ByVal IsActive_ As Boolean) As Boolean

        Dim Result As Boolean = False
        Dim Comm_Update As New SqlCommand

        Try
            ' RowCodeSort is recomputed from the new RowCode so the two columns never drift apart
            ' after an edit.
            Dim RowCodeSort_ As String = ERP_Common.Common.Common.GetRowCodeSort(RowCode_, 10)
            Dim UpdatedBy_ As Integer = PublicVariables.CurrentUserInfo_.RowID
            Dim FDateUpdate_ As String = WelmeviaLibrary.FarsiDate.strFarsiDate
            Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()
            ' Both values carry the marker prefix followed by SQL expressions rather than data.
            ' One is the server clock via GETDATE(), the other is an increment of the stored
            ' version. For example, a row at RowUpdateVersion 3 holds 4 after one successful
            ' update.
            Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
            Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

            ' Fields_ and Values_ are parallel again. GN_Company_ID, UniqueIdentifierValue and the
            ' Inserted columns are not listed, so an update never moves a row to another company
            ' or changes who created it.
            Dim Fields_ As Object() = {RowCode, _
                                       RowCodeSort, _
                                       RowName, _
                                       IsActive, _
                                       RowDesc, _
                                       UpdatedBy, _
                                       FDateUpdate, _
                                       FTimeUpdate, _
                                       UpdateServerDateTime, _
                                       RowUpdateVersion}
            Dim Values_ As Object() = {RowCode_, _
                                       RowCodeSort_, _
                                       RowName_, _
                                       IsActive_, _
                                       RowDesc_, _
                                       UpdatedBy_, _
                                       FDateUpdate_, _
                                       FTimeUpdate_, _
                                       UpdateServerDateTime_, _
                                       RowUpdateVersion_}
            ' The WHERE text refers to @RowID, which the builder is not given. The parameter is
            ' therefore added on the next lines, before execution, and the update cannot run
            ' without it.
            Comm_Update = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Update_Command(AC_AccountFloatGroup.TableName_, Fields_, Values_, "(RowID = @RowID)")
            Comm_Update.Connection = Connection_
            Comm_Update.Transaction = Transaction_

            Comm_Update.Parameters.AddWithValue("@RowID", RowID_)
            Dim RowsAffected As Integer = Comm_Update.ExecuteNonQuery()
            If RowsAffected > 0 Then
                Result = True
            End If

        Catch sql_Err As System.Data.SqlClient.SqlException
            WelmeviaLibrary.Msg.ErrSql(WelmeviaLibrary.Msg.GetFarsiException(sql_Err))
        Finally
            Comm_Update.Dispose()
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Removes the row whose RowID equals RowID_ and returns True when a row was deleted. It does
    ''' not test IsFixRecord or existence itself; those checks live in CanDelete.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Int64) As Boolean
        Dim Result As Boolean = False
        Dim Comm_Del As New SqlCommand

        Try
            ' The single field/value pair identifies the row by RowID only, so the delete is not
            ' limited by company.
            Dim Fields_ As Object() = {AC_AccountFloatGroup.RowID}
            Dim Values_ As Object() = {RowID_}
            Comm_Del = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Delete_Command(AC_AccountFloatGroup.TableName_, Fields_, Values_)
            Comm_Del.Connection = Connection_
            Comm_Del.Transaction = Transaction_
            If Comm_Del.ExecuteNonQuery() > 0 Then
                Result = True
            End If

        Catch sql_Err As System.Data.SqlClient.SqlException
            WelmeviaLibrary.Msg.ErrSql(WelmeviaLibrary.Msg.GetFarsiException(sql_Err))
        Finally
            Comm_Del.Dispose()
        End Try

        Return Result
    End Function

#End Region

#Region "Select"

    ''' <summary>
    ''' Returns every column of the row with RowID_, with no company filter. On a SqlException, or
    ''' when nothing is read, the result is an empty DataTable. CanEdit and CanDelete rely on its
    ''' Rows.Count to decide whether the record exists.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Int64) As DataTable
        Dim Ds As New DataSet
        Dim Da As New SqlDataAdapter

        Dim Cn As New SqlConnection(PublicVariables.CnString)
        Dim Comm As New SqlCommand

        Try
            Cn.Open()
            Comm = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_SelectAll_Command(AC_AccountFloatGroup.TableName_, "RowID = @RowID")
            Comm.Connection = Cn
            Comm.Parameters.AddWithValue("@RowID", RowID_)
            Da.SelectCommand = Comm
            Da.Fill(Ds)

        Catch sql_Err As System.Data.SqlClient.SqlException
            WelmeviaLibrary.Msg.ErrSql(WelmeviaLibrary.Msg.GetFarsiException(sql_Err))
        Finally
            Comm.Dispose()
            Da.Dispose()
            If Cn.State = ConnectionState.Open Then
                Cn.Close()
            End If
        End Try

        ' Fill may add no table when it fails. Adding a blank table guarantees that Tables(0)
        ' exists, so callers always get a DataTable and never Nothing.
        If Ds.Tables.Count = 0 Then Ds.Tables.Add()
        Return Ds.Tables(0)

    End Function

    ''' <summary>
    ''' Lists rows of the current company, optionally filtered on IsActive. Where_ is extra SQL text
    ''' and SortFileds_ is an ORDER BY list; both are inserted into the query verbatim.
    ''' </summary>
    Public Function Select_All(ByVal IsActive_ As ERP_Common.Enums.IsActive, _
                               ByVal Where_ As String, _
                               ByVal SortFileds_ As String) As DataTable

        Dim Ds As New DataSet
        Dim Da As New SqlDataAdapter
        Dim Cn As New SqlConnection(PublicVariables.CnString)
        Dim Comm As New SqlCommand

        Try
            Dim _Where As String = ""
            ' IsActive_ maps to an extra clause: All adds nothing, True keeps IsActive=1 and False
            ' keeps IsActive=0. Any other enum value leaves the clause empty, which behaves like
            ' All.
            Select Case IsActive_
                Case Enums.IsActive.All
                    _Where = ""
                Case Enums.IsActive.True
                    _Where = "and (A.IsActive=1)"
                Case Enums.IsActive.False
                    _Where = "and (A.IsActive=0)"
            End Select

            Dim SqlStr As String = ""

            SqlStr = ""
            ' The inner query adds the names of the inserting and updating users. LEFT JOIN keeps
            ' rows whose InsertedBy or UpdatedBy matches no user, and those rows get NULL in
            ' InsertedBy_N or UpdatedBy_N.
            SqlStr &= "SELECT A.*" & vbNewLine
            SqlStr &= ",U1.RowName AS InsertedBy_N" & vbNewLine
            SqlStr &= ",U2.RowName AS UpdatedBy_N" & vbNewLine
            SqlStr &= "FROM AC_AccountFloatGroup A " & vbNewLine
            SqlStr &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbNewLine
            SqlStr &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbNewLine
            ' WHERE (1=1) lets every later condition, the IsActive clause included, begin with AND
            ' whether or not anything comes before it.
            SqlStr &= "WHERE (1=1)" & vbNewLine
            SqlStr &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            SqlStr &= _Where & vbNewLine

            ' The query is wrapped as derived table Q so Where_ and the sort can use the computed
            ' InsertedBy_N and UpdatedBy_N columns. Where_ must be empty or begin with AND, for
            ' example "AND (RowCode LIKE '1%')". READ UNCOMMITTED lets the read see rows from open
            ' transactions, including the caller's own, without waiting on their locks.
            SqlStr = "" & _
            " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine & _
            "SELECT * FROM " & vbNewLine & _
            "(" & SqlStr & ")Q" & vbNewLine & _
            "WHERE (1=1) " & vbNewLine & _
            Where_ & vbNewLine

            ' SortFileds_ must not be Nothing, because Trim is called on it before any check. An
            ' empty or all-space string means no ORDER BY, and the row order is then left to the
            ' server.
            If SortFileds_.Trim.Length > 0 Then
                SqlStr &= "ORDER BY " & SortFileds_ & vbNewLine
            End If

            SqlStr &= vbNewLine

            Cn.Open()

            Comm.Connection = Cn
            Comm.CommandType = CommandType.Text
            Comm.CommandText = SqlStr

            ' The company is bound as a parameter, so only Where_ and SortFileds_ reach the SQL as
            ' raw text.
            Comm.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)

            Da.SelectCommand = Comm
            Da.Fill(Ds)

        Catch sql_Err As System.Data.SqlClient.SqlException
            WelmeviaLibrary.Msg.ErrSql(WelmeviaLibrary.Msg.GetFarsiException(sql_Err))
        Finally
            Comm.Dispose()
            Da.Dispose()
            If Cn.State = ConnectionState.Open Then
                Cn.Close()
            End If
        End Try

        If Ds.Tables.Count = 0 Then Ds.Tables.Add()
        Return Ds.Tables(0)

    End Function

    ''' <summary>
    ''' Works like Select_All, with three differences: the company comes from GN_Company_ID_ instead
    ''' of the session, the user-name joins are left out, and no ORDER BY is added. The same rules
    ''' for Where_ and the IsActive_ mapping apply.
    ''' </summary>
    Public Function Select_All_2(ByVal IsActive_ As Enums.IsActive, _
                             ByVal GN_Company_ID_ As Integer, _
                             ByVal AC_FinancialYear_ID_ As Integer, _
                             ByVal Where_ As String) As DataTable

        Dim Ds As New DataSet
        Dim Da As New SqlDataAdapter
        Dim Cn As New SqlConnection(PublicVariables.CnString)
        Dim Comm As New SqlCommand

        Try
            Dim _Where As String = ""
            Select Case IsActive_
                Case Enums.IsActive.All
                    _Where = ""
                Case Enums.IsActive.True
                    _Where = "and (A.IsActive=1)"
                Case Enums.IsActive.False
                    _Where = "and (A.IsActive=0)"
            End Select

            Dim SqlStr As String = ""

            SqlStr = ""
            SqlStr &= "SELECT A.*" & vbNewLine
            SqlStr &= "FROM AC_AccountFloatGroup A " & vbNewLine
            SqlStr &= "WHERE (1=1)" & vbNewLine
            SqlStr &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            SqlStr &= _Where & vbNewLine

            SqlStr = "" & _
            " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine & _
            "SELECT * FROM " & vbNewLine & _
            "(" & SqlStr & ")Q" & vbNewLine & _
            "WHERE (1=1) " & vbNewLine & _
            Where_ & vbNewLine

            SqlStr &= vbNewLine

            Cn.Open()

            Comm.Connection = Cn
            Comm.CommandType = CommandType.Text
            Comm.CommandText = SqlStr

            ' This is the only read method that filters on a company passed in by the caller, so
            ' it can list rows of a company other than the current one.
            Comm.Parameters.AddWithValue("@GN_Company_ID", GN_Company_ID_)

            Da.SelectCommand = Comm
            Da.Fill(Ds)

        Catch sql_Err As System.Data.SqlClient.SqlException
            WelmeviaLibrary.Msg.ErrSql(WelmeviaLibrary.Msg.GetFarsiException(sql_Err))
        Finally
            Comm.Dispose()
            Da.Dispose()
            If Cn.State = ConnectionState.Open Then
                Cn.Close()
            End If
        End Try

        If Ds.Tables.Count = 0 Then Ds.Tables.Add()
        Return Ds.Tables(0)

    End Function

    ''' <summary>
    ''' Returns True when no other row of the current company uses RowCode_. The comparison covers
    ''' the code as given and also the forms returned by GetFarsi and GetArabic.
    ''' </summary>
    Public Function IsUnique_RowCode(ByVal RowCode_ As String, _
                                     ByVal RowID_ As Int64) As Boolean

        Dim Result As Boolean = False
        Dim Cn As New SqlConnection(PublicVariables.CnString)
        Dim Comm As New SqlCommand

        Try
            Dim SQL_IsUnique As String = ""
            SQL_IsUnique &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            SQL_IsUnique &= "SELECT COUNT(*) " & vbNewLine
            SQL_IsUnique &= "FROM AC_AccountFloatGroup A" & vbNewLine
            SQL_IsUnique &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            ' Matching any of the three forms lets a code typed in a different character variant
            ' count as a duplicate of one already stored.
            SQL_IsUnique &= "AND ((A.RowCode = @RowCode)" & vbNewLine
            SQL_IsUnique &= "OR (A.RowCode = @RowCode_Farsi)" & vbNewLine
            SQL_IsUnique &= "OR (A.RowCode = @RowCode_Arabic))" & vbNewLine
            ' Excluding RowID_ lets an edited record keep its own code without being reported as a
            ' duplicate. For a new record, pass an ID that no row holds.
            SQL_IsUnique &= "AND (A.RowID <> @RowID)" & vbNewLine
            SQL_IsUnique &= "" & vbNewLine

            Cn.Open()
            With Comm
                .Connection = Cn
                .CommandType = CommandType.Text
                .CommandText = SQL_IsUnique

                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@RowCode", RowCode_)
                .Parameters.AddWithValue("@RowCode_Farsi", WelmeviaLibrary.WelmeviaValidation.Validating.GetFarsi(RowCode_))
                .Parameters.AddWithValue("@RowCode_Arabic", WelmeviaLibrary.WelmeviaValidation.Validating.GetArabic(RowCode_))
                .Parameters.AddWithValue("@RowID", RowID_)

                ' A count of zero means unique. If another row of the company already has code
                ' "12", checking "12" counts 1 and returns False. On a SqlException, Result stays
                ' False, so a failed check reads as not unique.
                Dim Count_ As Int64 = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(.ExecuteScalar(), 0)
                If Count_ = 0 Then
                    Result = True
                Else
                    Result = False
                End If
            End With

        Catch sql_Err As System.Data.SqlClient.SqlException
            WelmeviaLibrary.Msg.ErrSql(WelmeviaLibrary.Msg.GetFarsiException(sql_Err))
        Finally
            Comm = Nothing
            If Cn.State = ConnectionState.Open Then
                Cn.Close()
            End If
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Same check as IsUnique_RowCode, applied to RowName. It uses the same three spellings, the
    ''' same company scope and the same exclusion of RowID_, and returns False on a SqlException.
    ''' </summary>
    Public Function IsUnique_RowName(ByVal RowName_ As String, _
                                     ByVal RowID_ As Int64) As Boolean

        Dim Result As Boolean = False
        Dim Cn As New SqlConnection(PublicVariables.CnString)
        Dim Comm As New SqlCommand

        Try
            Dim SQL_IsUnique As String = ""
            SQL_IsUnique &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            SQL_IsUnique &= "SELECT COUNT(*) " & vbNewLine
            SQL_IsUnique &= "FROM AC_AccountFloatGroup A" & vbNewLine
            SQL_IsUnique &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            SQL_IsUnique &= "AND ((A.RowName = @RowName)" & vbNewLine
            SQL_IsUnique &= "OR (A.RowName = @RowName_Farsi)" & vbNewLine
            SQL_IsUnique &= "OR (A.RowName = @RowName_Arabic))" & vbNewLine
            SQL_IsUnique &= "AND (A.RowID <> @RowID)" & vbNewLine
            SQL_IsUnique &= "" & vbNewLine

            Cn.Open()
            With Comm
                .Connection = Cn
                .CommandType = CommandType.Text
                .CommandText = SQL_IsUnique

                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@RowName", RowName_)
                .Parameters.AddWithValue("@RowName_Farsi", WelmeviaLibrary.WelmeviaValidation.Validating.GetFarsi(RowName_))
                .Parameters.AddWithValue("@RowName_Arabic", WelmeviaLibrary.WelmeviaValidation.Validating.GetArabic(RowName_))
                .Parameters.AddWithValue("@RowID", RowID_)

                Dim Count_ As Int64 = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(.ExecuteScalar(), 0)
                If Count_ = 0 Then
                    Result = True
                Else
                    Result = False
                End If
            End With

        Catch sql_Err As System.Data.SqlClient.SqlException
            WelmeviaLibrary.Msg.ErrSql(WelmeviaLibrary.Msg.GetFarsiException(sql_Err))
        Finally
            Comm = Nothing
            If Cn.State = ConnectionState.Open Then
                Cn.Close()
            End If
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Returns rows of the current company whose RowName matches RowName_ or its GetFarsi or
    ''' GetArabic form, further narrowed by Where_. Where_ must again be empty or begin with AND,
    ''' since it follows WHERE (1=1) on the derived table Q.
    ''' </summary>
    Public Function Select_By_RowName(ByVal RowName_ As String, _
                                      ByVal Where_ As String) As DataTable
        Dim Ds As New DataSet
        Dim Da As New SqlDataAdapter
        Dim Cn As New SqlConnection(PublicVariables.CnString)
        Dim Comm As New SqlCommand

        Try
            Dim SqlStr_ As String = ""

            SqlStr_ = ""
            SqlStr_ &= "SELECT A.*" & vbNewLine
            SqlStr_ &= "FROM AC_AccountFloatGroup A " & vbNewLine
            SqlStr_ &= "WHERE (1=1)" & vbNewLine
            SqlStr_ &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            SqlStr_ &= "AND ((A.RowName = @RowName)" & vbNewLine
            SqlStr_ &= "OR (A.RowName = @RowName_Farsi)" & vbNewLine
            SqlStr_ &= "OR (A.RowName = @RowName_Arabic))" & vbNewLine
            SqlStr_ &= "" & vbNewLine

            Dim SqlStr As String = ""

            SqlStr = "" & _
            " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine & _
            "SELECT * FROM " & vbNewLine & _
            "(" & SqlStr_ & ")Q" & vbNewLine & _
            "WHERE (1=1) " & vbNewLine & _
            Where_ & vbNewLine

            SqlStr &= vbNewLine

            Cn.Open()
            With Comm
                .Connection = Cn
                .CommandType = CommandType.Text
                .CommandText = SqlStr


                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@RowName", RowName_)
                .Parameters.AddWithValue("@RowName_Farsi", WelmeviaLibrary.WelmeviaValidation.Validating.GetFarsi(RowName_))
                .Parameters.AddWithValue("@RowName_Arabic", WelmeviaLibrary.WelmeviaValidation.Validating.GetArabic(RowName_))
            End With

            Da.SelectCommand = Comm
            Da.Fill(Ds)

        Catch sql_Err As System.Data.SqlClient.SqlException
            WelmeviaLibrary.Msg.ErrSql(WelmeviaLibrary.Msg.GetFarsiException(sql_Err))
        Finally
            Comm.Dispose()
            Da.Dispose()
            If Cn.State = ConnectionState.Open Then
                Cn.Close()
            End If
        End Try

        If Ds.Tables.Count = 0 Then Ds.Tables.Add()
        Return Ds.Tables(0)
    End Function

#End Region

#Region "CRUD"

    ''' <summary>
    ''' Suggests the next numeric RowCode for the current company as a string. It reads outside any
    ''' transaction, so two callers can receive the same value before either one inserts.
    ''' </summary>
    Public Function Get_New_RowCode() As String
        Dim Result As String = "1"
        Dim Cn As New SqlConnection(PublicVariables.CnString)
        Dim Comm As New SqlCommand

        Try
            Dim SQL_GetNewCode As String = ""
            SQL_GetNewCode &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            ' Codes are cast to BIGINT, so the highest number wins rather than the highest text.
            ' For example, codes "7" and "41" give 42, and a company with no rows gives
            ' ISNULL(…,0)+1 = "1". A non-numeric code makes the cast fail, and the method returns
            ' "1".
            SQL_GetNewCode &= "SELECT ISNULL(MAX(CAST(A.RowCode AS BIGINT)),0) + 1" & vbNewLine
            SQL_GetNewCode &= "FROM AC_AccountFloatGroup A" & vbNewLine
            SQL_GetNewCode &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            SQL_GetNewCode &= "" & vbNewLine

            Cn.Open()
            With Comm
                .Connection = Cn
                .CommandType = CommandType.Text
                .CommandText = SQL_GetNewCode
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                Result = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(.ExecuteScalar(), 1).ToString()
            End With

        Catch sql_Err As System.Data.SqlClient.SqlException

            ' Errors in this method are only recorded in PublicVariables.Err_ and are not shown to
            ' the user. ErrNumber joins the VB Err.Number and the SqlException ErrorCode with "/".
            With PublicVariables.Err_
                .ErrDesc = sql_Err.Message
                .ErrNumber = Err.Number & "/" & sql_Err.ErrorCode
                .ErrRutine = ClassFullName_
            End With

        Catch ex As Exception

            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_
            End With

        Finally
            Comm = Nothing
            If Cn.State = ConnectionState.Open Then
                Cn.Close()
            End If
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Returns the RowID of the current company's row with the given FixRecordID, or -1. The value
    ''' -1 is both the starting result and the default passed to GetNumericValue, and it stays -1
    ''' when an error is caught. Errors are recorded in Err_ with this method's name.
    ''' </summary>
    Public Function Get_RowID_By_FixRecordID(ByVal FixRecordID_ As String) As Int64
        Dim Result As Int64 = -1
        Dim Cn As New SqlConnection(PublicVariables.CnString)
        Dim Comm As New SqlCommand

        Try
            Dim SQL_GetRowID As String = ""
            SQL_GetRowID &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            SQL_GetRowID &= "SELECT A.RowID " & vbNewLine
            SQL_GetRowID &= "FROM AC_AccountFloatGroup A" & vbNewLine
            SQL_GetRowID &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            SQL_GetRowID &= "AND (A.FixRecordID = @FixRecordID)" & vbNewLine
            SQL_GetRowID &= "" & vbNewLine

            Cn.Open()
            With Comm
                .Connection = Cn
                .CommandType = CommandType.Text
                .CommandText = SQL_GetRowID

                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@FixRecordID", FixRecordID_)

                Result = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(.ExecuteScalar(), -1)
            End With

        Catch sql_Err As System.Data.SqlClient.SqlException

            With PublicVariables.Err_
                .ErrDesc = sql_Err.Message
                .ErrNumber = Err.Number & "/" & sql_Err.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_RowID_By_FixRecordID"
            End With

        Catch ex As Exception

            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Get_RowID_By_FixRecordID"
            End With

        Finally
            Comm = Nothing
            If Cn.State = ConnectionState.Open Then
                Cn.Close()
            End If
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Looks up a row by name in the current company, using the same three spellings as
    ''' IsUnique_RowName. If several rows match, ExecuteScalar returns the RowID from the first row
    ''' the server sends back. The result is -1 when the query fails.
    ''' </summary>
    Public Function Get_RowID_By_RowName(ByVal RowName_ As String) As Int64
        Dim Result As Int64 = -1
        Dim Cn As New SqlConnection(PublicVariables.CnString)
        Dim Comm As New SqlCommand

        Try
            Dim SQL_GetRowID As String = ""
            SQL_GetRowID &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            SQL_GetRowID &= "SELECT RowID " & vbNewLine
            SQL_GetRowID &= "FROM AC_AccountFloatGroup A" & vbNewLine
            SQL_GetRowID &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            SQL_GetRowID &= "AND ((A.RowName = @RowName)" & vbNewLine
            SQL_GetRowID &= "OR (A.RowName = @RowName_Farsi)" & vbNewLine
            SQL_GetRowID &= "OR (A.RowName = @RowName_Arabic))" & vbNewLine
            SQL_GetRowID &= "" & vbNewLine

            Cn.Open()
            With Comm
                .Connection = Cn
                .CommandType = CommandType.Text
                .CommandText = SQL_GetRowID

                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@RowName", RowName_)
                .Parameters.AddWithValue("@RowName_Farsi", WelmeviaLibrary.WelmeviaValidation.Validating.GetFarsi(RowName_))
                .Parameters.AddWithValue("@RowName_Arabic", WelmeviaLibrary.WelmeviaValidation.Validating.GetArabic(RowName_))

                Result = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(.ExecuteScalar(), -1)
            End With

        Catch sql_Err As System.Data.SqlClient.SqlException
            WelmeviaLibrary.Msg.ErrSql(WelmeviaLibrary.Msg.GetFarsiException(sql_Err))
        Finally
            Comm = Nothing
            If Cn.State = ConnectionState.Open Then
                Cn.Close()
            End If
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Reads a name by RowID with no company filter. The result is an empty string when the query
    ''' fails.
    ''' </summary>
    Public Function Get_RowName(ByVal RowID_ As Int64) As String
        Dim Result As String = ""
        Dim Cn As New SqlConnection(PublicVariables.CnString)
        Dim Comm As New SqlCommand

        Try
            Dim SQL_GetNewCode As String = ""
            SQL_GetNewCode &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            SQL_GetNewCode &= "SELECT RowName " & vbNewLine
            SQL_GetNewCode &= "FROM AC_AccountFloatGroup A" & vbNewLine
            SQL_GetNewCode &= "WHERE (A.RowID = @RowID)" & vbNewLine
            SQL_GetNewCode &= "" & vbNewLine

            Cn.Open()
            With Comm
                .Connection = Cn
                .CommandType = CommandType.Text
                .CommandText = SQL_GetNewCode
                .Parameters.AddWithValue("@RowID", RowID_)

                Result = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(.ExecuteScalar(), "")
            End With

        Catch sql_Err As System.Data.SqlClient.SqlException
            WelmeviaLibrary.Msg.ErrSql(WelmeviaLibrary.Msg.GetFarsiException(sql_Err))
        Finally
            Comm = Nothing
            If Cn.State = ConnectionState.Open Then
                Cn.Close()
            End If
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Reads the IsFixRecord flag for RowID_. Rows with this flag set are refused by CanEdit and
    ''' CanDelete.
    ''' </summary>
    Public Function Get_IsFixRecord(ByVal RowID_ As Int64) As Boolean
        Dim Result As Boolean = False
        Dim Cn As New SqlConnection(PublicVariables.CnString)
        Dim Comm As New SqlCommand

        Try
            Dim SQL_GetIsFixRecord As String = ""
            SQL_GetIsFixRecord &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            SQL_GetIsFixRecord &= "SELECT IsFixRecord " & vbNewLine
            SQL_GetIsFixRecord &= "FROM AC_AccountFloatGroup A" & vbNewLine
            SQL_GetIsFixRecord &= "WHERE (A.RowID = @RowID)" & vbNewLine
            SQL_GetIsFixRecord &= "" & vbNewLine

            Cn.Open()
            With Comm
                .Connection = Cn
                ' CommandTimeout is in seconds, so this query may wait far longer than the default
                ' before failing.
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = SQL_GetIsFixRecord
                .Parameters.AddWithValue("@RowID", RowID_)

                Result = WelmeviaLibrary.WelmeviaValidation.Validating.GetBooleanValue(.ExecuteScalar(), False)

            End With

        Catch sql_Err As System.Data.SqlClient.SqlException

            With PublicVariables.Err_
                .ErrDesc = sql_Err.Message
                .ErrNumber = Err.Number & "/" & sql_Err.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_IsFixRecord"
            End With
            ' On any error the method reports the row as fixed. CanEdit and CanDelete then refuse,
            ' instead of allowing a change that was never checked.
            Result = True

        Catch ex As Exception

            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Get_IsFixRecord"
            End With
            Result = True

        Finally
            Comm = Nothing
            If Cn.State = ConnectionState.Open Then
                Cn.Close()
            End If
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Returns the RowCode of the current company's row that has the greatest RowCodeSort. The
    ''' result is an empty string when the company has no rows or the query fails, and errors are
    ''' recorded in Err_ without a message.
    ''' </summary>
    Public Function Get_MAX_RowCode() As String
        Dim Result As String = ""
        Dim Cn As New SqlConnection(PublicVariables.CnString)
        Dim Comm As New SqlCommand

        Try
            Dim SQL_GetMaxRowCode As String = ""
            SQL_GetMaxRowCode &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            SQL_GetMaxRowCode &= "SELECT TOP(1) A.RowCode" & vbNewLine
            SQL_GetMaxRowCode &= "FROM AC_AccountFloatGroup A" & vbNewLine
            SQL_GetMaxRowCode &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            ' The subquery finds the highest RowCodeSort within the company, and the outer query
            ' returns a RowCode holding that value. TOP(1) picks a single row when several rows
            ' share the same RowCodeSort.
            SQL_GetMaxRowCode &= "AND (A.RowCodeSort = " & vbNewLine
            SQL_GetMaxRowCode &= "(" & vbNewLine
            SQL_GetMaxRowCode &= "SELECT MAX(MAX_RS.RowCodeSort) " & vbNewLine
            SQL_GetMaxRowCode &= "FROM AC_AccountFloatGroup MAX_RS" & vbNewLine
            SQL_GetMaxRowCode &= "WHERE (MAX_RS.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            SQL_GetMaxRowCode &= "))" & vbNewLine
            SQL_GetMaxRowCode &= "" & vbNewLine

            Cn.Open()
            With Comm
                .Connection = Cn
                .CommandType = CommandType.Text
                .CommandText = SQL_GetMaxRowCode
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)

                Result = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(.ExecuteScalar(), "").ToString()
            End With

        Catch sql_Err As System.Data.SqlClient.SqlException

            With PublicVariables.Err_
                .ErrDesc = sql_Err.Message
                .ErrNumber = Err.Number & "/" & sql_Err.ErrorCode
                .ErrRutine = ClassFullName_
            End With

        Catch ex As Exception

            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_
            End With

        Finally
            Comm = Nothing
            If Cn.State = ConnectionState.Open Then
                Cn.Close()
            End If
        End Try

        Return Result
    End Function

#End Region

#Region "Can Edit or Can Delete"

    ''' <summary>
    ''' Returns True when the row exists and is not a fixed record. Otherwise it leaves the reason
    ''' in PublicVariables.Err_.ErrDesc.
    ''' </summary>
    Public Function CanEdit(ByVal RowID_ As Int64, ByVal IsShowErrMsg_ As Boolean) As Boolean
        Dim Result As Boolean = False
        ' Err_ is cleared first so ErrDesc holds only this check's outcome. If Get_IsFixRecord
        ' fails, it writes its own error, and the fixed-record message set below then replaces
        ' ErrDesc.
        PublicVariables.Err_.ClearErr()

        ' Existence is tested before the fixed flag, so a missing row gets the not-found message
        ' and never reaches Get_IsFixRecord.
        If Select_By_RowID(RowID_).Rows.Count <= 0 Then
            PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
        ElseIf Get_IsFixRecord(RowID_) = True Then
            PublicVariables.Err_.ErrDesc = "این رکورد توسط سیستم تعریف شده است" & _
                                            vbNewLine & _
                                            vbNewLine & _
                                            "امکان ویرایش وجود ندارد"
        Else
            Result = True
        End If

        ' The message is shown only when editing is refused and IsShowErrMsg_ is True. With the
        ' flag False, the caller must read Err_.ErrDesc itself.
        If Result = False And IsShowErrMsg_ = True Then
            PublicVariables.Err_.MsgErr()
        End If

        Return Result
    End Function

    ''' <summary>
    ''' Applies the same two checks as CanEdit, in the same order, with delete-worded messages.
    ''' Delete_ does not call this method, so the check has to be made before deleting.
    ''' </summary>
    Public Function CanDelete(ByVal RowID_ As Int64, ByVal IsShowErrMsg_ As Boolean) As Boolean
        Dim Result As Boolean = False
        PublicVariables.Err_.ClearErr()

        ' A row that no longer exists is refused before the fixed-record lookup, the same way as
        ' in CanEdit.
        If Select_By_RowID(RowID_).Rows.Count <= 0 Then
            PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
        ElseIf Get_IsFixRecord(RowID_) = True Then
            PublicVariables.Err_.ErrDesc = "این رکورد توسط سیستم تعریف شده است" & _
                                            vbNewLine & _
                                            vbNewLine & _
                                            "امکان حذف وجود ندارد"
        Else
            Result = True
        End If

        ' As in CanEdit, the stored message is shown only on refusal and only when IsShowErrMsg_
        ' is True.
        If Result = False And IsShowErrMsg_ = True Then
            PublicVariables.Err_.MsgErr()
        End If

        Return Result
    End Function

#End Region

End Class

End Namespace
