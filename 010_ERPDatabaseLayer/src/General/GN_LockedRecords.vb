#Region "Imports"

Imports ERP_Common.PublicVariables
Imports ERP_Common.Enums
Imports System.Data.SqlClient
Imports WelmeviaLibrary

#End Region


Namespace General
''' <summary>
''' Records which document of which type is locked for the current company in GN_LockedRecords, and
''' reads those lock rows back. Insert_ and both Delete_ overloads run on the connection and
''' transaction handed in by the caller, so the lock row commits or rolls back with the caller's own
''' work. They never throw: on failure they fill the shared ERP_Common.PublicVariables.Err_ and
''' return False. The two Select functions open their own connection from CnString, ignore the
''' stored transaction, and rethrow after filling Err_. The company, and the user for Insert_, come
''' from the global CurrentCompanyInfo_ and CurrentUserInfo_.
''' </summary>
Public Class GN_LockedRecords

#Region "Constructor"
    ''' <summary>
    ''' The transaction must belong to the connection, or be Nothing, because SqlCommand rejects any
    ''' other pairing. The connection must already be open before Insert_ or Delete_ runs
    ''' ExecuteNonQuery.
    ''' </summary>
    Sub New(ByVal _Transaction As SqlTransaction, _
            ByVal _Connection As SqlConnection)

        Me.Transaction_ = _Transaction
        Me.Connection_ = _Connection

    End Sub
    ''' <summary>
    ''' Leaves Connection and Transaction as Nothing, which is enough for the Select functions.
    ''' Insert_ and Delete_ need Connection set first; otherwise ExecuteNonQuery throws, the general
    ''' Catch fills Err_ and they return False.
    ''' </summary>
    Sub New()

    End Sub
#End Region

#Region "Members"
    ''' <summary>
    ''' Joined with a method name to give Err_.ErrRutine, for example
    ''' "ERP_DatabaseLayer.General.GN_LockedRecords.Insert_".
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.General.GN_LockedRecords."
    Public Const TableName_ As String = "GN_LockedRecords"

    ''' <summary>
    ''' Column names of GN_LockedRecords. They are passed to the SQL builder as field names, so each
    ''' must match the table column exactly.
    ''' </summary>
    Public Const RowID As String = "RowID"
    Public Const GN_Company_ID As String = "GN_Company_ID"
    Public Const GN_Fix_LockedRecordsType_ID As String = "GN_Fix_LockedRecordsType_ID"
    Public Const Record_RowID As String = "Record_RowID"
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

#Region "Properties"
    Private Transaction_ As SqlTransaction
    Public Property Transaction() As SqlTransaction
        Get
            Return Transaction_
        End Get
        Set(ByVal Value As SqlTransaction)
            Transaction_ = Value
        End Set
    End Property

    Private Connection_ As SqlConnection
    Public Property Connection() As SqlConnection
        Get
            Return Connection_
        End Get
        Set(ByVal Value As SqlConnection)
            Connection_ = Value
        End Set
    End Property
#End Region

#Region "Functions"

#Region "Insert"
    Public Function Insert_(ByVal GN_Fix_LockedRecordsType_ID_ As ERP_Common.Enums.GN_Fix_LockedRecordsType, _
                            ByVal Record_RowID_ As Double) As Boolean
        ' Stays False unless at least one row is affected; any caught exception also leaves it
        ' False.
        Dim flag As Boolean = False

        ' Declared outside Try so that Finally can reach it; the command returned by the builder
        ' replaces this instance.
        Dim cmd As New SqlClient.SqlCommand
        Try

            '--------------------------------------------
            Dim Company_ID As Integer = CType(ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID, Integer)
            ' The insert stamps only the inserting user, date and time; UpdatedBy and the update
            ' stamps are not set here.
            Dim Inserted_By As Integer = CType(ERP_Common.PublicVariables.CurrentUserInfo_.RowID, Integer)
            Dim FromDate As String = WelmeviaLibrary.FarsiDate.strFarsiDate
            Dim FromTime As String = WelmeviaLibrary.Common.Common.MyFormatTime()

            ' Parallel arrays, where ObjectValues(i) is the value for column FieldNames(i). ReDim
            ' to 5 gives six slots, one per inserted column, so adding a column means growing both
            ' arrays and keeping the indexes aligned.
            Dim FieldNames(-1), ObjectValues(-1) As Object
            ReDim FieldNames(5), ObjectValues(5)

            FieldNames(0) = GN_Company_ID
            ObjectValues(0) = Company_ID

            FieldNames(1) = GN_Fix_LockedRecordsType_ID
            ObjectValues(1) = GN_Fix_LockedRecordsType_ID_

            FieldNames(2) = Record_RowID
            ' Id of the locked record in its own table; Select_All joins it against RowID of
            ' AC_DocH, WH_InputDocH or WH_OutputDocH according to the lock type.
            ObjectValues(2) = Record_RowID_

            FieldNames(3) = InsertedBy
            ObjectValues(3) = Inserted_By

            FieldNames(4) = FDateInsert
            ObjectValues(4) = FromDate

            FieldNames(5) = FTimeInsert
            ObjectValues(5) = FromTime

            '--------------------------------------------
            cmd = WelmeviaSQL.SQL_Builder.Build_Insert_Command(TableName_, FieldNames, ObjectValues)
            ' Uses the caller's connection and transaction instead of opening a new one, so the
            ' lock belongs to the caller's unit of work.
            cmd.Connection = Me.Connection_
            cmd.Transaction = Me.Transaction_

            ' Result is the number of rows affected, so a successful single-row insert gives 1 and
            ' flag becomes True.
            Dim Result As Integer = cmd.ExecuteNonQuery()

            If Result > 0 Then
                flag = True
            End If

        Catch SqlExp As SqlClient.SqlException
            ' ErrNumber joins the VB Err.Number and the SqlException ErrorCode with "/". The error
            ' is not rethrown, so callers must check the return value and then read Err_.
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = SqlExp.Message
                .ErrNumber = CStr(Err.Number) & "/" & CStr(SqlExp.ErrorCode)
                .ErrRutine = ClassFullName_ & "Insert_"
            End With

        Catch ex As Exception
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_ & "Insert_"
            End With
        Finally
            ' Disposes the builder's command on success and on every caught failure.
            cmd.Dispose()
        End Try
        Return flag
    End Function
#End Region

#Region "Delete"
    ''' <summary>
    ''' Deletes by the lock row's own RowID and returns True only when at least one row was removed.
    ''' When no row matches it returns False with Err_ untouched, so False alone does not mean an
    ''' error.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Long) As Boolean
        Dim flag As Boolean = False

        Dim cmd As New SqlClient.SqlCommand
        Try

            Dim WhereFieldNames(-1), WhereObjectValues(-1) As Object

            ' One where pair is given to the builder: the RowID column with the given value.
            ReDim WhereFieldNames(0), WhereObjectValues(0)
            WhereFieldNames(0) = RowID
            WhereObjectValues(0) = RowID_

            cmd = WelmeviaSQL.SQL_Builder.Build_Delete_Command(TableName_, WhereFieldNames, WhereObjectValues)
            cmd.Connection = Connection_
            ' Runs in the caller's transaction, like Insert_.
            cmd.Transaction = Transaction_

            Dim Result As Integer = cmd.ExecuteNonQuery()

            If Result > 0 Then
                flag = True
            End If

        Catch SqlExp As SqlClient.SqlException
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = SqlExp.Message
                .ErrNumber = CStr(Err.Number) & "/" & CStr(SqlExp.ErrorCode)
                .ErrRutine = ClassFullName_ & "Delete_"
            End With

        Catch ex As Exception
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_ & "Delete_"
            End With
        Finally
            cmd.Dispose()
        End Try
        Return flag
    End Function
    ''' <summary>
    ''' Unlocks a record without knowing its lock RowID by matching lock type and record id
    ''' together. It returns True when at least one row was deleted.
    ''' </summary>
    Public Function Delete_(ByVal GN_Fix_LockedRecordsType_ID_ As ERP_Common.Enums.GN_Fix_LockedRecordsType, _
                            ByVal Record_RowID_ As Double) As Boolean
        Dim flag As Boolean = False

        '--------------------------------------------
        Dim cmd As New SqlClient.SqlCommand
        Try

            Dim WhereFieldNames(-1), WhereObjectValues(-1) As Object

            ' Two where pairs, with index 0 for the lock type and index 1 for the record id; both
            ' arrays must keep the same order.
            ReDim WhereFieldNames(1), WhereObjectValues(1)

            WhereFieldNames(0) = GN_Fix_LockedRecordsType_ID
            WhereObjectValues(0) = GN_Fix_LockedRecordsType_ID_

            WhereFieldNames(1) = Record_RowID
            WhereObjectValues(1) = Record_RowID_

            cmd = WelmeviaSQL.SQL_Builder.Build_Delete_Command(TableName_, WhereFieldNames, WhereObjectValues)
            cmd.Connection = Connection_
            cmd.Transaction = Transaction_

            Dim Result As Integer = cmd.ExecuteNonQuery()

            If Result > 0 Then
                flag = True
            End If

        Catch SqlExp As SqlClient.SqlException
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = SqlExp.Message
                .ErrNumber = CStr(Err.Number) & "/" & CStr(SqlExp.ErrorCode)
                .ErrRutine = ClassFullName_ & "Delete_"
            End With

        Catch ex As Exception
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_ & "Delete_"
            End With
        Finally
            cmd.Dispose()
        End Try
        Return flag
    End Function
#End Region

#Region "Update"
#End Region

#Region "Select"
    ''' <summary>
    ''' Uses its own connection from CnString and ignores the stored Transaction_, so the read is
    ''' not part of the caller's transaction.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable
        Dim ds As DataSet = New DataSet
        Dim da As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter
        Dim cn As SqlConnection = New SqlConnection(CnString)
        Dim cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand
        Try
            cn.Open()

            ' The filter text carries the @RowID placeholder, and the value is bound on the
            ' builder's command just below.
            cmd = WelmeviaSql.SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
            cmd.Connection = cn

            cmd.Parameters.AddWithValue("@RowID", RowID_)

            da.SelectCommand = cmd
            ' When no row matches, Fill still yields a table that has no rows, so Tables(0)
            ' exists.
            da.Fill(ds)

        Catch ex As SqlClient.SqlException
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
            ' Unlike Insert_ and Delete_, errors are recorded and then rethrown, so the Return
            ' below is not reached.
            Throw

        Catch ex As Exception
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
            Throw
        Finally
            cmd.Dispose()
            da.Dispose()

            ' The connection is open only if cn.Open succeeded, so a failed Open is not closed
            ' again.
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
        End Try
        Return ds.Tables(0)
    End Function

    ''' <summary>
    ''' Lists the lock rows of the current company for one lock type. It adds RecordInfo, describing
    ''' the locked document, and the names of the inserting and updating users. Where_ is appended
    ''' as raw SQL to the outer query.
    ''' </summary>
    Public Function Select_All(ByVal GN_Fix_LockedRecordsType_ID_ As Integer, ByVal Where_ As String) As DataTable
        Dim ds As DataSet = New DataSet
        Dim da As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter
        Dim cn As SqlConnection = New SqlConnection(CnString)
        Dim cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand
        Try

            Dim str_Sql_Pattern = ""
            str_Sql_Pattern &= "SELECT A.*" & ControlChars.CrLf
            ' Picks the RecordInfo expression. For -1 or an unknown type it is N'', so the column
            ' always exists. For a document type it joins labelled DocNo and FDate, and DocNo is
            ' cast to NVARCHAR so it can be concatenated.
            Select Case GN_Fix_LockedRecordsType_ID_
                Case -1
                    str_Sql_Pattern &= ",RecordInfo = N''" & ControlChars.CrLf

                Case ERP_Common.Enums.GN_Fix_LockedRecordsType.AC_DocH
                    str_Sql_Pattern &= ",RecordInfo = (N' شماره سند : ' + CAST(DH.DocNo AS NVARCHAR(100)) + N' ' + N' تاریخ : ' + DH.FDate)" & ControlChars.CrLf

                Case ERP_Common.Enums.GN_Fix_LockedRecordsType.WH_InputDocH
                    str_Sql_Pattern &= ",RecordInfo = (N' شماره رسید : ' + CAST(IDH.DocNo AS NVARCHAR(100)) + N' ' + N' تاریخ : ' + IDH.FDate)" & ControlChars.CrLf

                Case ERP_Common.Enums.GN_Fix_LockedRecordsType.WH_OutputDocH
                    str_Sql_Pattern &= ",RecordInfo = (N' شماره حواله : ' + CAST(ODH.DocNo AS NVARCHAR(100)) + N' ' + N' تاریخ : ' + ODH.FDate)" & ControlChars.CrLf

                Case Else
                    str_Sql_Pattern &= ",RecordInfo = N''" & ControlChars.CrLf

            End Select
            str_Sql_Pattern &= ",U1.RowName AS InsertedBy_N" & ControlChars.CrLf
            str_Sql_Pattern &= ",U2.RowName AS UpdatedBy_N" & ControlChars.CrLf
            str_Sql_Pattern &= "FROM GN_LockedRecords A " & ControlChars.CrLf
            str_Sql_Pattern &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & ControlChars.CrLf
            str_Sql_Pattern &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & ControlChars.CrLf
            ' Adds the join whose alias (DH, IDH, ODH) the first Select Case refers to. A new lock
            ' type needs a case in both Select Case blocks, or the query names an unknown alias.
            ' For -1 and unknown types no join is added.
            Select Case GN_Fix_LockedRecordsType_ID_
                Case ERP_Common.Enums.GN_Fix_LockedRecordsType.AC_DocH
                    str_Sql_Pattern &= "LEFT JOIN AC_DocH DH ON A.Record_RowID = DH.RowID" & ControlChars.CrLf
                Case ERP_Common.Enums.GN_Fix_LockedRecordsType.WH_InputDocH
                    str_Sql_Pattern &= "LEFT JOIN WH_InputDocH IDH ON A.Record_RowID = IDH.RowID" & ControlChars.CrLf
                Case ERP_Common.Enums.GN_Fix_LockedRecordsType.WH_OutputDocH
                    str_Sql_Pattern &= "LEFT JOIN WH_OutputDocH ODH ON A.Record_RowID = ODH.RowID" & ControlChars.CrLf
            End Select
            ' Both filters are bound as parameters, so only the current company's rows of the
            ' requested type are read.
            str_Sql_Pattern &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & ControlChars.CrLf
            str_Sql_Pattern &= "AND (A.GN_Fix_LockedRecordsType_ID = @GN_Fix_LockedRecordsType_ID)" & ControlChars.CrLf
            str_Sql_Pattern &= ControlChars.CrLf

            Dim str_Sql As String = ""
            ' READ UNCOMMITTED lets this read skip other transactions' locks, at the price of
            ' possibly seeing uncommitted lock rows.
            str_Sql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & ControlChars.CrLf
            str_Sql &= "SELECT * FROM " & ControlChars.CrLf
            ' Wrapping the inner query as derived table Q lets Where_ name computed columns such
            ' as RecordInfo or InsertedBy_N. Because WHERE (1=1) comes first, Where_ must be empty
            ' or start with AND/OR, for example "AND Record_RowID = 5".
            str_Sql &= "(" & str_Sql_Pattern & ")Q" & ControlChars.CrLf
            str_Sql &= "WHERE (1=1) " & ControlChars.CrLf
            str_Sql &= Where_ & ControlChars.CrLf
            str_Sql &= ControlChars.CrLf

            cn.Open()

            cmd.Connection = cn
            cmd.CommandType = CommandType.Text
            cmd.CommandText = str_Sql

            With cmd
                ' The company comes from the global CurrentCompanyInfo_, not from a parameter,
                ' matching the company that Insert_ writes.
                .Parameters.AddWithValue("@GN_Company_ID", ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@GN_Fix_LockedRecordsType_ID", GN_Fix_LockedRecordsType_ID_)
            End With

            da.SelectCommand = cmd
            da.Fill(ds)

        Catch ex As SqlClient.SqlException
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
            Throw

        Catch ex As Exception
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
            Throw
        Finally
            cmd.Dispose()
            da.Dispose()

            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
        End Try
        ' Only the first result table is returned, which holds the outer SELECT's rows.
        Return ds.Tables(0)
    End Function
#End Region

#End Region

End Class
End Namespace
