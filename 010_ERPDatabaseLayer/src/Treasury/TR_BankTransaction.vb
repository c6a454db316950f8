Imports System
Imports System.Data
Imports System.Data.SqlClient 
Imports ERP_Common
Imports ERP_Common.Enums
Imports WelmeviaLibrary
Imports WelmeviaLibrary.Common
Imports WelmeviaLibrary.FarsiDate
Imports WelmeviaLibrary.WelmeviaValidation
Imports WelmeviaLibrary.WelmeviaSQL
Imports WelmeviaLibrary.WelmeviaInterface
Imports WelmeviaLibrary.SecurityClass

Namespace Treasury
''' <summary>
''' Data access for the TR_BankTransaction table. Insert_, Update_ and Delete_ run on the
''' Connection_ and Transaction_ supplied by the caller, so the caller controls commit and rollback.
''' Every read opens its own short-lived connection from PublicVariables.CnString. When something
''' fails, each method fills Err_ with a description, a number and a routine name. The write methods
''' then return False, the Select methods rethrow the exception, and the Get and IsUnique methods
''' return their starting value.
''' </summary>
Public Class TR_BankTransaction

#Region "Class Constructor"
    ''' <summary>
    ''' Prefix joined with each method's ThisMethodName to form Err_.ErrRutine, for example
    ''' "ERP_DatabaseLayer.Treasury.TR_BankTransaction.Insert_".
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Treasury.TR_BankTransaction."
    ''' <summary>
    ''' Stores the caller's open connection and transaction for the three write methods; the read
    ''' methods never use them.
    ''' </summary>
    Public Sub New( _
                   ByVal _Transaction As SqlTransaction, _
                   ByVal _Connection As SqlConnection _
                )
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub
    ''' <summary>
    ''' Leaves Connection_ and Transaction_ as Nothing. Set the Connection and Transaction
    ''' properties before calling a write method; otherwise ExecuteNonQuery throws, the general
    ''' Catch records it in Err_, and the method returns False.
    ''' </summary>
    Public Sub New()
    End Sub
#End Region

#Region "Class Properties"
    ''' <summary>
    ''' Shared by Insert_, Update_ and Delete_; each attaches both to its command just before
    ''' executing it.
    ''' </summary>
    Private Transaction_ As SqlTransaction
    Private Connection_ As SqlConnection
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

#Region "Fields Name"
    ''' <summary>
    ''' Column names serve two purposes: they go into the name arrays passed to SQL_Builder, and
    ''' they are the keys for reading DataRow values in Get_TR_RecPayH, CanEdit and CanDelete, so
    ''' renaming a column affects both.
    ''' </summary>
    Public Const TableName_ As String = "TR_BankTransaction"
    Public Const RowID As String = "RowID"
    Public Const GN_Company_ID As String = "GN_Company_ID"
    Public Const TR_Coffer_ID As String = "TR_Coffer_ID"
    Public Const TR_Fix_BankTransactionType_ID As String = "TR_Fix_BankTransactionType_ID"
    Public Const TR_BankAccount_ID As String = "TR_BankAccount_ID"
    Public Const TR_RecPayH_ID As String = "TR_RecPayH_ID"
    Public Const DocNo As String = "DocNo"
    Public Const Tot As String = "Tot"
    Public Const FDate As String = "FDate"
    Public Const Babat As String = "Babat"
    Public Const FDate2 As String = "FDate2"
    Public Const FishNo As String = "FishNo"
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

#Region "Insert Query"
    ''' <summary>
    ''' Adds one row. Company, inserting user and insert date and time are taken from the current
    ''' session and clock rather than from the parameters. Returns True only when ExecuteNonQuery
    ''' reports at least one affected row. Failures are not rethrown: they return False with Err_
    ''' filled. The new RowID is not returned.
    ''' </summary>
    Public Function Insert_( _
                            ByVal TR_Fix_BankTransactionType_ID_ As TR_Fix_BankTransactionType _
                            , ByVal TR_BankAccount_ID_ As Long _
                            , ByVal TR_Coffer_ID_ As Long _
                            , ByVal Tot_ As Decimal _
                            , ByVal Babat_ As String _
                            , ByVal FDate_ As String _
                            , ByVal DocNo_ As Long _
                            , ByVal FDate2_ As String _
                            , ByVal FishNo_ As String _
                            , ByVal RowDesc_ As String _
                            , ByVal TR_RecPayH_ID_ As Object _
                            , ByVal UniqueIdentifierValue_ As String _
                        ) As Boolean


        '------------------------------------------------------------------------------
        Dim Res As Boolean = False
        Const ThisMethodName As String = "Insert_"
        '------------------------------------------------------------------------------
        Dim sqlcmd As New SqlCommand
        '------------------------------------------------------------------------------
        Try
            '----------------------------------------------------------------------------
            If TR_RecPayH_ID_ = -1 Then
                ' A value of -1 means no linked TR_RecPayH header, so the column is stored as
                ' NULL. This matters because Select_For_AutoDoc only returns rows whose
                ' TR_RecPayH_ID IS NULL. Passing any other value stores it as given.
                TR_RecPayH_ID_ = DBNull.Value
            End If

            ' The row is owned by the session's current company, and every read in this class
            ' filters on that same company ID.
            Dim GN_Company_ID_ As Integer = PublicVariables.CurrentCompanyInfo_.RowID
            Dim InsertedBy_ As Integer = PublicVariables.CurrentUserInfo_.RowID
            ' Insert date and time are stored as strings from the client clock, not server time.
            ' Update_ records server time separately through UpdateServerDateTime.
            Dim FDateInsert_ As String = FarsiDate.strFarsiDate
            Dim FTimeInsert_ As String = WelmeviaLibrary.Common.Common.MyFormatTime


            ' ColumnsName and ColumnsValue are parallel arrays: entry i in one pairs with entry i
            ' in the other. A new column must go at the same index in both. UpdatedBy, the update
            ' date and time, InsertServerDateTime and RowUpdateVersion are not listed, so the
            ' table decides their values on insert.
            Dim ColumnsName() As Object = {GN_Company_ID, TR_BankAccount_ID, TR_Coffer_ID, TR_Fix_BankTransactionType_ID, Tot, Babat, FDate, DocNo, RowDesc, UniqueIdentifierValue, TR_RecPayH_ID, FDate2, FishNo, InsertedBy, FDateInsert, FTimeInsert}
            Dim ColumnsValue() As Object = {GN_Company_ID_, TR_BankAccount_ID_, TR_Coffer_ID_, TR_Fix_BankTransactionType_ID_, Tot_, Babat_, FDate_, DocNo_, RowDesc_, UniqueIdentifierValue_, TR_RecPayH_ID_, FDate2_, FishNo_, InsertedBy_, FDateInsert_, FTimeInsert_}

            ' The builder returns a new command from the table name and the two arrays. Connection
            ' and transaction are attached afterwards.
            sqlcmd = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Insert_Command(TableName_, ColumnsName, ColumnsValue)


            ' Running inside the caller's transaction means this insert is undone if the caller
            ' rolls back.
            sqlcmd.Connection = Connection_
            sqlcmd.Transaction = Transaction_

            ' ExecuteNonQuery returns the number of affected rows; zero leaves Res False without
            ' touching Err_.
            If sqlcmd.ExecuteNonQuery > 0 Then Res = True

        Catch [SqlExp] As SqlException
            ' ErrNumber joins the VB Err.Number and the SqlException ErrorCode with "/", for
            ' example "5/-2146232060", so it is a string rather than a single number.
            Err_.ErrDesc = [SqlExp].Message
            Err_.ErrNumber = Err.Number & "/" & [SqlExp].ErrorCode
            Err_.ErrRutine = ClassFullName_ & ThisMethodName

        Catch ex As Exception
            ' Non-SQL failures, such as a missing connection, land here and are logged through the
            ' VB Err object instead of ex.
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & ThisMethodName

        Finally
            ' The command is disposed on every path; the connection belongs to the caller and
            ' stays open.
            sqlcmd.Dispose()
        End Try
        '----------------------------------------------------------------------------

        Return Res

    End Function

#End Region

#Region "Update Query"
    ''' <summary>
    ''' Updates the editable columns of the row matched by RowID_. Transaction type, company, RowID,
    ''' TR_RecPayH_ID and the insert audit columns are not in the column list, so they never change
    ''' here.
    ''' </summary>
    Public Function Update_( _
                            ByVal RowID_ As Long _
                            , ByVal TR_BankAccount_ID_ As Long _
                            , ByVal TR_Coffer_ID_ As Long _
                            , ByVal Tot_ As Decimal _
                            , ByVal Babat_ As String _
                            , ByVal FDate_ As String _
                            , ByVal DocNo_ As Long _
                            , ByVal FDate2_ As String _
                            , ByVal FishNo_ As String _
                            , ByVal RowDesc_ As String _
                        ) As Boolean


        '------------------------------------------------------------------------------
        Const ThisMethodName As String = "Update_"
        ' Res stays False unless at least one row is affected. A RowID_ with no row therefore
        ' returns False while Err_ stays empty, which is how not-found can be told apart from an
        ' error.
        Dim Res As Boolean = False
        '------------------------------------------------------------------------------
        Dim sqlcmd As New SqlCommand
        '------------------------------------------------------------------------------
        Try
            '----------------------------------------------------------------------------

            Dim UpdatedBy_ As Integer = PublicVariables.CurrentUserInfo_.RowID
            Dim FDateUpdate_ As String = FarsiDate.strFarsiDate
            Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime
            ' These two values are not plain data. Each is the <<Sql_Keyword>> marker followed by
            ' SQL text: the server clock, and the row's own current RowUpdateVersion plus one. A
            ' row at version 3 is written with the expression 3 + 1 = 4.
            Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
            Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "


            ' Parallel to ColumnsValue entry by entry, like Insert_. The last two names pair with
            ' the marker strings above.
            Dim ColumnsName() As Object = {TR_BankAccount_ID, TR_Coffer_ID, Tot, Babat, FDate, FDate2, FishNo, DocNo, RowDesc, UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime, RowUpdateVersion}
            Dim ColumnsValue() As Object = {TR_BankAccount_ID_, TR_Coffer_ID_, Tot_, Babat_, FDate_, FDate2_, FishNo_, DocNo_, RowDesc_, UpdatedBy_, FDateUpdate_, FTimeUpdate_, UpdateServerDateTime_, RowUpdateVersion_}

            ' The condition text names @RowID, but the builder is not given its value. The
            ' parameter is added separately after the command is built, and the name must match
            ' exactly.
            sqlcmd = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, ColumnsName, ColumnsValue, "(RowID = @RowID)")

            sqlcmd.Connection = Connection_
            sqlcmd.Transaction = Transaction_
            ' The @RowID value is added after the builder's own parameters; without it the command
            ' fails with a missing-parameter SqlException.
            sqlcmd.Parameters.AddWithValue("@RowID", RowID_)

            If sqlcmd.ExecuteNonQuery > 0 Then Res = True

        Catch [SqlExp] As SqlException
            Err_.ErrDesc = [SqlExp].Message
            Err_.ErrNumber = Err.Number & "/" & [SqlExp].ErrorCode
            Err_.ErrRutine = ClassFullName_ & ThisMethodName

        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & ThisMethodName

        Finally
            sqlcmd.Dispose()
        End Try
        '----------------------------------------------------------------------------

        Return Res

    End Function

#End Region

#Region "Delete Query"
    ''' <summary>
    ''' Removes the row whose RowID equals RowID_. It does not call CanDelete, so the check against
    ''' accounting documents only happens if the caller runs it first.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Long) As Boolean

        '------------------------------------------------------------------------------

        Dim Res As Boolean = False
        Const ThisMethodName As String = "Delete_"
        '----------------------------------------------------------------------------
        Dim sqlcmd As New SqlCommand
        '-------------------------------------------
        Try
            '-------------------------------------------

            Dim ColumnsName() As Object = {RowID}
            ' A one-entry pair of arrays: the RowID column name and its value, which become the
            ' delete condition.
            Dim ColumnsValue() As Object = {RowID_}

            ' The builder turns the name/value pair into the delete command; the command runs in
            ' the caller's transaction set below.
            sqlcmd = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Delete_Command(TableName_, ColumnsName, ColumnsValue)


            sqlcmd.Connection = Connection_
            sqlcmd.Transaction = Transaction_

            ' Deleting a RowID that does not exist affects zero rows and returns False with Err_
            ' empty.
            If sqlcmd.ExecuteNonQuery > 0 Then Res = True

        Catch [SqlExp] As SqlException
            Err_.ErrDesc = [SqlExp].Message
            Err_.ErrNumber = Err.Number & "/" & [SqlExp].ErrorCode
            Err_.ErrRutine = ClassFullName_ & ThisMethodName

        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & ThisMethodName

        Finally
            sqlcmd.Dispose()
            '-------------------------------------------
        End Try

        ' True means exactly what ExecuteNonQuery reported: one or more rows removed.
        Return Res


    End Function

#End Region

#Region "Select Query"
    ''' <summary>
    ''' Returns every column of one row using a fresh connection, not the caller's transaction. Rows
    ''' written in a caller's still-open transaction are not part of this read. Get_TR_RecPayH,
    ''' CanEdit and CanDelete all start from this method.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable
        '----------------------------------------------------------------------------

        Dim DataSet As New DataSet
        ' Adapter, connection and command are created before Try so the Finally block can always
        ' clean them up.
        Dim adpt As New SqlDataAdapter
        Dim Cnn As New SqlConnection(PublicVariables.CnString)
        Dim sqlcmd As New SqlCommand

        '----------------------------------------------------------------------------
        Const ThisMethodName As String = "Select_By_RowID"
        '----------------------------------------------------------------------------
        Try
            '-------------------------------------------
            Cnn.Open()

            ' The condition text uses @RowID, which is supplied on the next lines after the
            ' connection is set.
            sqlcmd = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
            sqlcmd.Connection = Cnn
            sqlcmd.Parameters.AddWithValue("@RowID", RowID_)

            adpt.SelectCommand = sqlcmd
            ' Fill creates the result table in DataSet. An unknown RowID yields a table with zero
            ' rows, not an error.
            adpt.Fill(DataSet)

            '-------------------------------------------
        Catch [SqlExp] As SqlException
            Err_.ErrDesc = [SqlExp].Message
            Err_.ErrNumber = Err.Number & "/" & [SqlExp].ErrorCode
            Err_.ErrRutine = ClassFullName_ & ThisMethodName
            ' Unlike the write methods, the exception is rethrown after Err_ is filled, so callers
            ' such as CanEdit also receive it.
            Throw

        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & ThisMethodName
            Throw

        Finally
            sqlcmd.Dispose()
            adpt.Dispose()
            ' If Open itself failed the connection is not open, so Close is called only when
            ' needed.
            If (Cnn.State = ConnectionState.Open) Then
                Cnn.Close()
            End If
            '-------------------------------------------

        End Try
        ' After a successful Fill there is exactly one table; callers test Rows.Count to detect a
        ' missing row.
        Return DataSet.Tables(0)
        '----------------------------------------------------------------------------

    End Function

    ''' <summary>
    ''' Lists one transaction type for the current company between FDate1_ and FDate2_, optionally
    ''' for one bank account, along with coffer, account, user, payment-header and
    ''' accounting-document names. The inner query is wrapped as derived table Q, so Where_ can
    ''' filter on computed aliases such as TR_BankAccount_ID_N. Where_ follows "WHERE (1=1)" and
    ''' must therefore be empty or begin with AND or OR.
    ''' </summary>
    Public Function Select_All( _
                                ByVal TR_Fix_BankTransactionType_ID_ As ERP_Common.Enums.TR_Fix_BankTransactionType _
                                , ByVal TR_BankAccount_ID_ As Long _
                                , ByVal FDate1_ As String _
                                , ByVal FDate2_ As String _
                                , ByVal Where_ As String _
                            ) As DataTable

        '----------------------------------------------------------------------------
        Dim DataSet As New DataSet
        Dim adpt As New SqlDataAdapter
        Dim Cnn As New SqlConnection(PublicVariables.CnString)
        Dim sqlcmd As New SqlCommand

        Const ThisMethodName As String = "Select_All"
        '----------------------------------------------------------------------------
        Try
            '-------------------------------------------------------------------------------------------
            Dim Str_Select As String = ""

            ' The first select block keeps all base columns (A.*) and adds display names under _N
            ' and codes under _C suffixes, which Where_ and callers refer to by these alias names.
            Str_Select &= "SELECT A.*" & vbCrLf
            Str_Select &= ",C.RowName AS TR_Coffer_ID_N" & vbCrLf
            Str_Select &= ",BA.RowCode AS TR_BankAccount_ID_C" & vbCrLf
            Str_Select &= ",BA.RowName AS TR_BankAccount_ID_N" & vbCrLf
            ' Joins the receipt/payment type name, a space and the header DocNo. When there is no
            ' linked header both parts are NULL, so the whole column is NULL.
            Str_Select &= ",FRPT.RowName + N' ' + CAST(RPH.DocNo AS NVARCHAR(100)) AS TR_RecPayH_DocNo " & vbCrLf
            Str_Select &= "" & vbCrLf

            ' These columns depend on the DD alias, which is only defined by the Select Case
            ' further down.
            Str_Select &= ",DD.AC_DocH_ID " & vbCrLf
            Str_Select &= ",DH.DocNo AS DocH_DocNo" & vbCrLf
            Str_Select &= ",FY.RowName AS AC_FinancialYear_ID_N" & vbCrLf
            Str_Select &= ",DH.AC_FinancialYear_ID" & vbCrLf

            Str_Select &= ",U1.RowName AS InsertedBy_N" & vbCrLf
            Str_Select &= ",U2.RowName AS UpdatedBy_N" & vbCrLf

            ' All joins are LEFT JOINs, so a transaction still appears when its coffer, account,
            ' users or header are missing.
            Str_Select &= "FROM TR_BankTransaction A " & vbCrLf
            Str_Select &= "LEFT JOIN TR_Coffer C ON A.TR_Coffer_ID = C.RowID" & vbCrLf
            Str_Select &= "LEFT JOIN TR_BankAccount BA ON A.TR_BankAccount_ID = BA.RowID" & vbCrLf
            Str_Select &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
            Str_Select &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf

            ' TR_RecPayH_ID may be NULL (see Insert_), so this LEFT JOIN then finds nothing and
            ' the header columns are NULL.
            Str_Select &= "LEFT JOIN TR_RecPayH RPH ON A.TR_RecPayH_ID = RPH.RowID" & vbCrLf
            Str_Select &= "LEFT JOIN TR_Fix_RecPayType FRPT ON RPH.TR_Fix_RecPayType_ID = FRPT.RowID" & vbCrLf

            ' The DD join is chosen by type: دریافت matches AC_DocD rows with AC_Fix_AutoDoc_ID
            ' 23, and پرداخت matches those with 24. Any other value adds no DD join. DD is still
            ' referenced in the select list and the next join, so the server rejects the command
            ' and the SqlException is rethrown.
            Select Case TR_Fix_BankTransactionType_ID_
                Case TR_Fix_BankTransactionType.دریافت
                    ' AutoDocID links the detail row back to A.RowID. If several detail rows match
                    ' one transaction, that transaction appears once per matching row.
                    Str_Select &= "LEFT JOIN AC_DocD DD ON A.RowID = DD.AutoDocID AND DD.AC_Fix_AutoDoc_ID = 23 AND DD.AutoDoc_Recognition = 1" & vbCrLf

                Case TR_Fix_BankTransactionType.پرداخت
                    Str_Select &= "LEFT JOIN AC_DocD DD ON A.RowID = DD.AutoDocID AND DD.AC_Fix_AutoDoc_ID = 24 AND DD.AutoDoc_Recognition = 1" & vbCrLf

            End Select

            ' The header and financial-year joins hang off DD, so a transaction with no accounting
            ' detail gets NULL for AC_DocH_ID, DocH_DocNo and the year columns.
            Str_Select &= "LEFT JOIN AC_DocH DH ON DD.AC_DocH_ID = DH.RowID" & vbCrLf
            Str_Select &= "LEFT JOIN AC_FinancialYear FY ON DH.AC_FinancialYear_ID = FY.RowID" & vbCrLf

            ' FDate is compared as a string with BETWEEN. Correct ranges therefore depend on
            ' fixed-width year-month-day text, whose text order matches date order.
            Str_Select &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            Str_Select &= "AND (A.TR_Fix_BankTransactionType_ID = @TR_Fix_BankTransactionType_ID)" & vbCrLf
            Str_Select &= "AND (A.FDate BETWEEN @FDate1 AND @FDate2)" & vbCrLf

            ' A TR_BankAccount_ID_ of -1 or less means all accounts. The @TR_BankAccount_ID
            ' parameter is still added below even when this condition is absent.
            If TR_BankAccount_ID_ > -1 Then
                Str_Select &= "AND (A.TR_BankAccount_ID = @TR_BankAccount_ID)" & vbCrLf
            End If

            ' Str_Select is finished here and is then placed inside Str_Root as the derived table.
            Str_Select &= "" & vbCrLf

            Dim Str_Root As String = ""

            ' Applies only to this new connection. The query reads rows other transactions have
            ' not yet committed and does not wait on their locks.
            Str_Root &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Str_Root &= "SELECT * FROM " & vbCrLf
            ' SQL Server requires an alias on a derived table; Q is also what Where_ filters
            ' against.
            Str_Root &= "(" & Str_Select & ")Q" & vbCrLf
            Str_Root &= "WHERE (1=1) " & vbCrLf
            ' Where_ is inserted as raw text, not as a parameter, so it must be valid SQL over Q's
            ' column names.
            Str_Root &= Where_ & vbCrLf
            Str_Root &= "" & vbCrLf

            '-------------------------------------------------------------------------------------------
            Cnn.Open()

            With sqlcmd
                .Connection = Cnn
                .CommandType = CommandType.Text
                .CommandText = Str_Root

                With .Parameters
                    ' Company comes from the session, matching the value Insert_ stores.
                    .AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    ' The enum is passed through AddWithValue, which sends its underlying integer
                    ' value.
                    .AddWithValue("@TR_Fix_BankTransactionType_ID", TR_Fix_BankTransactionType_ID_)
                    .AddWithValue("@TR_BankAccount_ID", TR_BankAccount_ID_)
                    .AddWithValue("@FDate1", FDate1_)
                    .AddWithValue("@FDate2", FDate2_)
                End With

            End With
            ' The adapter uses the prepared command; Fill produces the single table returned
            ' below.
            adpt.SelectCommand = sqlcmd
            adpt.Fill(DataSet)

            '-------------------------------------------
        Catch [SqlExp] As SqlException
            Err_.ErrDesc = [SqlExp].Message
            Err_.ErrNumber = Err.Number & "/" & [SqlExp].ErrorCode
            Err_.ErrRutine = ClassFullName_ & ThisMethodName
            ' Rethrown like Select_By_RowID, so a failed query reaches the caller instead of
            ' producing an empty table.
            Throw

        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & ThisMethodName
            Throw

        Finally
            ' Command and adapter are disposed, and the connection is closed only if Open
            ' succeeded.
            sqlcmd.Dispose()
            adpt.Dispose()
            If (Cnn.State = ConnectionState.Open) Then
                Cnn.Close()
            End If
        End Try
        ' One table per call, possibly empty when nothing matches the filters.
        Return DataSet.Tables(0)
        '----------------------------------------------------------------------------

    End Function

    ''' <summary>
    ''' Returns transactions of one type for the current company that have no matching AC_DocD row
    ''' and no TR_RecPayH link. There is no date or account filter; Where_ again filters the wrapped
    ''' Q.
    ''' </summary>
    Public Function Select_For_AutoDoc(ByVal TR_Fix_BankTransactionType_ID_ As ERP_Common.Enums.TR_Fix_BankTransactionType, ByVal Where_ As String) As DataTable

        '----------------------------------------------------------------------------
        Dim DataSet As New DataSet
        Dim adpt As New SqlDataAdapter
        Dim Cnn As New SqlConnection(PublicVariables.CnString)
        Dim sqlcmd As New SqlCommand

        Const ThisMethodName As String = "Select_For_AutoDoc"
        '----------------------------------------------------------------------------
        Try
            '-------------------------------------------------------------------------------------------
            Dim Str_Select As String = ""

            ' The select list matches Select_All minus the TR_RecPayH_DocNo column, since only
            ' unlinked rows are returned here.
            Str_Select &= "SELECT A.*" & vbCrLf
            Str_Select &= ",C.RowName AS TR_Coffer_ID_N" & vbCrLf
            Str_Select &= ",BA.RowCode AS TR_BankAccount_ID_C" & vbCrLf
            Str_Select &= ",BA.RowName AS TR_BankAccount_ID_N" & vbCrLf
            Str_Select &= "" & vbCrLf
            Str_Select &= ",DD.AC_DocH_ID " & vbCrLf
            Str_Select &= ",DH.DocNo AS DocH_DocNo" & vbCrLf
            Str_Select &= ",FY.RowName AS AC_FinancialYear_ID_N" & vbCrLf
            Str_Select &= ",DH.AC_FinancialYear_ID" & vbCrLf
            Str_Select &= ",U1.RowName AS InsertedBy_N" & vbCrLf
            Str_Select &= ",U2.RowName AS UpdatedBy_N" & vbCrLf
            Str_Select &= "FROM TR_BankTransaction A " & vbCrLf
            Str_Select &= "LEFT JOIN TR_Coffer C ON A.TR_Coffer_ID = C.RowID" & vbCrLf
            Str_Select &= "LEFT JOIN TR_BankAccount BA ON A.TR_BankAccount_ID = BA.RowID" & vbCrLf
            Str_Select &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
            Str_Select &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf

            ' Same 23/24 choice as in Select_All. The WHERE clause below references DD, so other
            ' type values fail on the server in the same way.
            Select Case TR_Fix_BankTransactionType_ID_
                Case TR_Fix_BankTransactionType.دریافت
                    Str_Select &= "LEFT JOIN AC_DocD DD ON A.RowID = DD.AutoDocID AND DD.AC_Fix_AutoDoc_ID = 23 AND DD.AutoDoc_Recognition = 1" & vbCrLf

                Case TR_Fix_BankTransactionType.پرداخت
                    Str_Select &= "LEFT JOIN AC_DocD DD ON A.RowID = DD.AutoDocID AND DD.AC_Fix_AutoDoc_ID = 24 AND DD.AutoDoc_Recognition = 1" & vbCrLf

            End Select

            ' Header and financial-year joins hang off DD, so rows with no detail carry NULL
            ' document and year columns.
            Str_Select &= "LEFT JOIN AC_DocH DH ON DD.AC_DocH_ID = DH.RowID" & vbCrLf
            Str_Select &= "LEFT JOIN AC_FinancialYear FY ON DH.AC_FinancialYear_ID = FY.RowID" & vbCrLf

            ' With a LEFT JOIN, DD.RowID IS NULL keeps only transactions that have no detail row
            ' of the chosen kind.
            Str_Select &= "WHERE (DD.RowID IS NULL)" & vbCrLf
            Str_Select &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            Str_Select &= "AND (A.TR_Fix_BankTransactionType_ID = @TR_Fix_BankTransactionType_ID)" & vbCrLf
            ' Only rows inserted with TR_RecPayH_ID_ = -1, stored as NULL by Insert_, pass this
            ' filter.
            Str_Select &= "AND (A.TR_RecPayH_ID IS NULL)" & vbCrLf

            Str_Select &= "" & vbCrLf

            Dim Str_Root As String = ""

            ' Same isolation setting and Q wrapper as Select_All.
            Str_Root &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Str_Root &= "SELECT * FROM " & vbCrLf
            Str_Root &= "(" & Str_Select & ")Q" & vbCrLf
            Str_Root &= "WHERE (1=1) " & vbCrLf
            Str_Root &= Where_ & vbCrLf
            Str_Root &= "" & vbCrLf
            '-------------------------------------------------------------------------------------------
            Cnn.Open()

            With sqlcmd
                .Connection = Cnn
                .CommandType = CommandType.Text
                .CommandText = Str_Root

                With .Parameters
                    .AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    .AddWithValue("@TR_Fix_BankTransactionType_ID", TR_Fix_BankTransactionType_ID_)
                End With

            End With
            ' The adapter uses the prepared command; Fill produces the single table returned
            ' below.
            adpt.SelectCommand = sqlcmd
            adpt.Fill(DataSet)

            '-------------------------------------------
        Catch [SqlExp] As SqlException
            Err_.ErrDesc = [SqlExp].Message
            Err_.ErrNumber = Err.Number & "/" & [SqlExp].ErrorCode
            Err_.ErrRutine = ClassFullName_ & ThisMethodName
            ' Failures are rethrown after Err_ is filled, as in the other Select methods.
            Throw

        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & ThisMethodName
            Throw

        Finally
            sqlcmd.Dispose()
            adpt.Dispose()
            If (Cnn.State = ConnectionState.Open) Then
                Cnn.Close()
            End If
        End Try
        ' One table per call, possibly empty.
        Return DataSet.Tables(0)
        '----------------------------------------------------------------------------

    End Function

#End Region

#Region "Get Query"
    ''' <summary>
    ''' Reads only the type column of one row. ExecuteScalar returns Nothing when the row is absent,
    ''' and GetNumericValue is given 0 as the fallback. On any exception MaxCode keeps its starting
    ''' 0, so 0 covers both not-found and failure.
    ''' </summary>
    Public Function Get_TR_Fix_BankTransactionType_ID(ByVal RowID_ As Long) As Integer
        ' Declared Long but returned through an Integer function, so the value is narrowed on
        ' return.
        Dim MaxCode As Long = 0

        Dim Cnn As New SqlConnection(PublicVariables.CnString)
        Dim sqlcmd As New SqlCommand

        Const ThisMethodName As String = "Get_TR_Fix_BankTransactionType_ID"

        Try
            '-------------------------------------------------------------------------------------------
            Dim Str_Select As String = ""

            ' Same uncommitted-read setting as the other reads.
            Str_Select &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Str_Select &= "SELECT A.TR_Fix_BankTransactionType_ID " & vbCrLf
            Str_Select &= "FROM TR_BankTransaction A" & vbCrLf
            Str_Select &= "WHERE (A.RowID = @RowID)" & vbCrLf
            Str_Select &= "" & vbCrLf

            '------------------------------------------------------------------------------------------- 
            Cnn.Open()

            With sqlcmd
                .Connection = Cnn
                .CommandType = CommandType.Text
                .CommandText = Str_Select

                With .Parameters
                    .AddWithValue("@RowID", RowID_)
                End With
            End With
            ' ExecuteScalar takes the first column of the first row, which is the type ID or
            ' Nothing.
            MaxCode = Validating.GetNumericValue(sqlcmd.ExecuteScalar, 0)
            '-------------------------------------------
        Catch [SqlExp] As SqlException
            Err_.ErrDesc = [SqlExp].Message
            Err_.ErrNumber = Err.Number & "/" & [SqlExp].ErrorCode
            Err_.ErrRutine = ClassFullName_ & ThisMethodName

        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & ThisMethodName

        Finally
            ' Only the reference is cleared here; the connection is closed just below.
            sqlcmd = Nothing

            If (Cnn.State = ConnectionState.Open) Then
                Cnn.Close()
            End If
        End Try

        Return MaxCode
        '----------------------------------------------------------------------------

    End Function
    ''' <summary>
    ''' Proposes the next document number for one type within the current company, so each type
    ''' numbers independently. With existing DocNo values 7 and 9 it returns 10; with none, ISNULL
    ''' makes MAX 0 and the result is 1. On an exception MaxCode keeps -1.
    ''' </summary>
    Public Function Get_New_DocNo(ByVal TR_Fix_BankTransactionType_ID_ As ERP_Common.Enums.TR_Fix_BankTransactionType) As Long
        ' -1 is what the caller receives if the query throws; a normal result is always 1 or more.
        Dim MaxCode As Long = -1

        Dim Cnn As New SqlConnection(PublicVariables.CnString)
        Dim sqlcmd As New SqlCommand

        Const ThisMethodName As String = "Get_New_DocNo"

        Try
            '-------------------------------------------------------------------------------------------
            Dim Str_Select As String = ""

            Str_Select &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            ' Nothing is reserved: two callers reading before either inserts receive the same
            ' number, and IsUnique_DocNo is the separate check for that.
            Str_Select &= "SELECT ISNULL(MAX(A.DocNo),0) + 1" & vbCrLf
            Str_Select &= "FROM TR_BankTransaction A" & vbCrLf
            Str_Select &= "WHERE (A.TR_Fix_BankTransactionType_ID = @TR_Fix_BankTransactionType_ID)" & vbCrLf
            Str_Select &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            Str_Select &= "" & vbCrLf

            '------------------------------------------------------------------------------------------- 
            Cnn.Open()

            With sqlcmd
                .Connection = Cnn
                .CommandType = CommandType.Text
                .CommandText = Str_Select

                With .Parameters
                    .AddWithValue("@TR_Fix_BankTransactionType_ID", TR_Fix_BankTransactionType_ID_)
                    .AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)  'بدست آوردن بزرگترین کد در یک شرکت
                End With
            End With
            ' 1 is passed as the fallback for an empty scalar, which matches the query's own
            ' result when no rows exist.
            MaxCode = Validating.GetNumericValue(sqlcmd.ExecuteScalar, 1)
            '-------------------------------------------
        Catch [SqlExp] As SqlException
            Err_.ErrDesc = [SqlExp].Message
            Err_.ErrNumber = Err.Number & "/" & [SqlExp].ErrorCode
            Err_.ErrRutine = ClassFullName_ & ThisMethodName

        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & ThisMethodName

        Finally
            ' Only the reference is cleared here; the connection is closed just below.
            sqlcmd = Nothing

            If (Cnn.State = ConnectionState.Open) Then
                Cnn.Close()
            End If
        End Try

        Return MaxCode
        '----------------------------------------------------------------------------

    End Function
    ''' <summary>
    ''' True when no other row of the same type and company already has DocNo_. Pass the record's
    ''' own RowID_ when editing so it does not clash with itself, or an ID no row has, such as -1,
    ''' for a new record. Example: rows 5 and 8 both have DocNo 12; checking 12 with RowID_ 5 counts
    ''' row 8, gives 1, and returns False.
    ''' </summary>
    Public Function IsUnique_DocNo(ByVal TR_Fix_BankTransactionType_ID_ As ERP_Common.Enums.TR_Fix_BankTransactionType, ByVal DocNo_ As Long, ByVal RowID_ As Long) As Boolean

        ' Starts False, so a failed query reports the number as not unique.
        Dim Res As Boolean = False

        Dim Cnn As New SqlConnection(PublicVariables.CnString)
        Dim sqlcmd As New SqlCommand

        Const ThisMethodName As String = "IsUnique_DocNo"

        Try
            '-------------------------------------------------------------------------------------------
            Dim Str_Select As String = ""

            Str_Select &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Str_Select &= "SELECT COUNT(*) " & vbCrLf
            Str_Select &= "FROM TR_BankTransaction A" & vbCrLf
            Str_Select &= "WHERE (A.TR_Fix_BankTransactionType_ID = @TR_Fix_BankTransactionType_ID)" & vbCrLf
            Str_Select &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            Str_Select &= "AND (A.DocNo = @DocNo)" & vbCrLf
            ' Excluding RowID_ is what lets an unchanged record pass the check during an edit.
            Str_Select &= "AND (A.RowID <> @RowID)" & vbCrLf
            Str_Select &= "" & vbCrLf

            '------------------------------------------------------------------------------------------- 
            Cnn.Open()

            With sqlcmd
                .Connection = Cnn
                .CommandType = CommandType.Text
                .CommandText = Str_Select

                With .Parameters
                    .AddWithValue("@TR_Fix_BankTransactionType_ID", TR_Fix_BankTransactionType_ID_)
                    .AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    .AddWithValue("@DocNo", DocNo_)
                    .AddWithValue("@RowID", RowID_)
                End With
            End With
            ' COUNT(*) always returns a row. Zero other matches means the number is free.
            If CLng(Validating.GetNumericValue(sqlcmd.ExecuteScalar, 0)) = 0 Then
                Res = True
            Else
                Res = False
            End If
            '-------------------------------------------
        Catch [SqlExp] As SqlException
            Err_.ErrDesc = [SqlExp].Message
            Err_.ErrNumber = Err.Number & "/" & [SqlExp].ErrorCode
            Err_.ErrRutine = ClassFullName_ & ThisMethodName

        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & ThisMethodName

        Finally
            ' Only the reference is cleared here; the connection is closed just below.
            sqlcmd = Nothing

            If (Cnn.State = ConnectionState.Open) Then
                Cnn.Close()
            End If
        End Try

        Return Res
        '----------------------------------------------------------------------------

    End Function

    ''' <summary>
    ''' Returns the linked TR_RecPayH ID, or -1 when the row is missing or the column is NULL. This
    ''' is the same -1 convention Insert_ turns into NULL. SQL errors from Select_By_RowID propagate
    ''' as exceptions.
    ''' </summary>
    Public Function Get_TR_RecPayH(ByVal RowID_ As Long) As Long
        Dim Res As Long = -1
        Dim DT As DataTable

        DT = Select_By_RowID(RowID_)
        If DT.Rows.Count > 0 Then
            ' GetNumericValue receives -1 as the fallback, which covers the DBNull stored for
            ' unlinked rows.
            Res = Validating.GetNumericValue(DT.Rows(0)(TR_RecPayH_ID), -1)
        End If

        Return Res

    End Function
#End Region

#Region "Can Edit Query"
    ''' <summary>
    ''' Decides whether a transaction may be edited. The row must exist. If an accounting header is
    ''' found through AC_DocD for its type, that header must not be locked and must belong to the
    ''' current financial year. Every failure sets PublicVariables.Err_.ErrDesc and jumps to
    ''' ExitLine. The message is shown only when IsShowErrMsg_ is True.
    ''' </summary>
    Public Function CanEdit(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean

        '---------------------------------------------------------------------------------
        Dim Res As Boolean = False
        ' Clearing first ensures that a False result carries only this check's message.
        PublicVariables.Err_.ClearErr()
        '---------------------------------------------------------------------------------
        Dim DT As DataTable = Select_By_RowID(RowID_)
        Dim TR_Fix_BankTransactionType_ID_ As Integer = -1

        If DT.Rows.Count > 0 Then
            ' The stored type decides which AC_Fix_AutoDoc kind to look up below; a NULL type
            ' becomes -1.
            TR_Fix_BankTransactionType_ID_ = Validating.GetNumericValue(DT.Rows(0)(TR_Fix_BankTransactionType_ID), -1)
        Else
            PublicVariables.Err_.ErrDesc = "برگه انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
            GoTo ExitLine
        End If

        Dim DocD As New ERP_DatabaseLayer.Accounting.AC_DocD
        Dim DocH As New ERP_DatabaseLayer.Accounting.AC_DocH

        Dim AC_DocH_ID_ As Long = -1
        ' Types other than دریافت and پرداخت leave AC_DocH_ID_ at -1, which skips both document
        ' checks and allows the edit.
        Select Case TR_Fix_BankTransactionType_ID_
            Case TR_Fix_BankTransactionType.دریافت
                AC_DocH_ID_ = DocD.Get_AC_DocH_ID(Enums.AC_Fix_AutoDoc.دریافت_نقدی, RowID_)

            Case TR_Fix_BankTransactionType.پرداخت
                AC_DocH_ID_ = DocD.Get_AC_DocH_ID(Enums.AC_Fix_AutoDoc.پرداخت_نقدی, RowID_)
        End Select
        ' -1 from Get_AC_DocH_ID is treated as no accounting document, so the transaction is
        ' editable.
        If AC_DocH_ID_ <> -1 Then
            Dim _DocH As DataTable = DocH.Select_By_RowID(AC_DocH_ID_)
            Dim AC_FinancialYear_ID_ As Long = -1
            ' If the header row is missing the year stays -1, which differs from the current
            ' year's RowID, so the edit is refused by the year check.
            If _DocH.Rows.Count > 0 Then
                AC_FinancialYear_ID_ = Validating.GetNumericValue(_DocH.Rows(0)("AC_FinancialYear_ID"), -1)
            End If

            ' The lock check runs before the year check, so a locked document reports the lock
            ' message even when it is also from another year.
            If ERP_DatabaseLayer.General.Functions.IsLocked(GN_Fix_LockedRecordsType.سند_حسابداری, AC_DocH_ID_, False) Then
                PublicVariables.Err_.ErrDesc = "سند حسابداری انتخاب شده در دست ویرایش می باشد، امکان ادامه عملیات بر روی این سند وجود ندارد"
                GoTo ExitLine
            End If

            ' Only documents of PublicVariables.CurrentFinancialYearInfo_ can be changed through
            ' their source transaction.
            If AC_FinancialYear_ID_ <> PublicVariables.CurrentFinancialYearInfo_.RowID Then
                PublicVariables.Err_.ErrDesc = "سند انتخاب شده مربوط به دوره مالی جاری نمی باشد، امکان ویرایش وجود ندارد"
                GoTo ExitLine
            End If
        End If

        ' Reached only when every check passed; each failure jumps over this line.
        Res = True

ExitLine:
        ' All failure paths land here with Res still False, so the message is shown once when the
        ' caller asked for it.
        If Res = False And IsShowErrMsg_ = True Then
            PublicVariables.Err_.MsgErr()
        End If

        Return Res

    End Function

    ''' <summary>
    ''' Applies the same checks in the same order as CanEdit; only the error texts differ. SQL
    ''' errors from Select_By_RowID are thrown rather than returned as False.
    ''' </summary>
    Public Function CanDelete(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean

        '---------------------------------------------------------------------------------
        Dim Res As Boolean = False
        ' Clearing first ensures that a False result carries only this check's message.
        PublicVariables.Err_.ClearErr()
        '---------------------------------------------------------------------------------
        Dim DT As DataTable = Select_By_RowID(RowID_)
        Dim TR_Fix_BankTransactionType_ID_ As Integer = -1

        If DT.Rows.Count > 0 Then
            ' The stored type decides which AC_Fix_AutoDoc kind to look up below; a NULL type
            ' becomes -1.
            TR_Fix_BankTransactionType_ID_ = Validating.GetNumericValue(DT.Rows(0)(TR_Fix_BankTransactionType_ID), -1)
        Else
            PublicVariables.Err_.ErrDesc = "برگه انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
            GoTo ExitLine
        End If

        Dim DocD As New ERP_DatabaseLayer.Accounting.AC_DocD
        Dim DocH As New ERP_DatabaseLayer.Accounting.AC_DocH

        Dim AC_DocH_ID_ As Long = -1
        ' Types other than دریافت and پرداخت skip the document lookup, and the row may be deleted.
        Select Case TR_Fix_BankTransactionType_ID_
            Case TR_Fix_BankTransactionType.دریافت
                AC_DocH_ID_ = DocD.Get_AC_DocH_ID(Enums.AC_Fix_AutoDoc.دریافت_نقدی, RowID_)

            Case TR_Fix_BankTransactionType.پرداخت
                AC_DocH_ID_ = DocD.Get_AC_DocH_ID(Enums.AC_Fix_AutoDoc.پرداخت_نقدی, RowID_)
        End Select
        ' A found header leads to the lock check and the financial-year check, in that order.
        If AC_DocH_ID_ <> -1 Then
            Dim _DocH As DataTable = DocH.Select_By_RowID(AC_DocH_ID_)
            Dim AC_FinancialYear_ID_ As Long = -1
            ' A missing header row leaves the year at -1, which fails the current-year check.
            If _DocH.Rows.Count > 0 Then
                AC_FinancialYear_ID_ = Validating.GetNumericValue(_DocH.Rows(0)("AC_FinancialYear_ID"), -1)
            End If

            ' A document locked for editing blocks the delete before the year is compared.
            If ERP_DatabaseLayer.General.Functions.IsLocked(GN_Fix_LockedRecordsType.سند_حسابداری, AC_DocH_ID_, False) Then
                PublicVariables.Err_.ErrDesc = "سند حسابداری انتخاب شده در دست ویرایش می باشد، امکان ادامه عملیات بر روی این سند وجود ندارد"
                GoTo ExitLine
            End If

            ' Only documents of PublicVariables.CurrentFinancialYearInfo_ can be removed through
            ' their source transaction.
            If AC_FinancialYear_ID_ <> PublicVariables.CurrentFinancialYearInfo_.RowID Then
                PublicVariables.Err_.ErrDesc = "سند انتخاب شده مربوط به دوره مالی جاری نمی باشد، امکان حذف وجود ندارد"
                GoTo ExitLine
            End If
        End If

        ' Reached only when every check passed; each failure jumps over this line.
        Res = True

ExitLine:
        ' All failure paths land here with Res still False, so the message is shown once when the
        ' caller asked for it.
        If Res = False And IsShowErrMsg_ = True Then
            PublicVariables.Err_.MsgErr()
        End If

        Return Res

    End Function

#End Region

End Class
End Namespace
