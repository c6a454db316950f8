Imports System.Data
Imports System.Data.SqlClient
Imports WelmeviaLibrary
Imports WelmeviaLibrary.WelmeviaSQL
Imports WelmeviaLibrary.WelmeviaValidation
Imports WelmeviaLibrary.FarsiDate
Imports WelmeviaLibrary.Common.Common

Imports ERP_Common
Imports ERP_Common.PublicVariables
Imports ERP_Common.Enums


Namespace Banking
''' <summary>
''' Stores and queries the signature holders attached to bank accounts in table
''' BN_AccountSignatureHolder, each row linking an account to a customer with a legal post and a
''' relation to the owner. Insert_, Update_ and the two deletes run on the Connection_ and
''' Transaction_ that the caller supplies, so the caller owns opening, committing and rolling back.
''' Reads and existence checks instead open their own short-lived connection from CnString. Inserts
''' stamp the current company from CurrentCompanyInfo_, and the list and check queries filter on it.
''' Methods report failure through their return value (False, or an empty DataTable when nothing was
''' filled) and write the details into the shared Err_ record rather than throwing.
''' </summary>
Public Class BN_AccountSignatureHolder

    ''' <summary>
    ''' Prefix joined with the method name into Err_.ErrRutine, e.g.
    ''' "ERP_DatabaseLayer.Banking.BN_AccountSignatureHolder.Insert_", so a recorded error names its
    ''' routine.
    ''' </summary>
    Const ClassFullName_ As String = "ERP_DatabaseLayer.Banking.BN_AccountSignatureHolder."

    ''' <summary>
    ''' Passed to SQL_Builder by the write methods and Select_By_RowID; the hand-written queries in
    ''' Select_All, Select_All_By_BN_Customer_ID and the two checks spell the table name out, so a
    ''' rename has to touch both places.
    ''' </summary>
    Public Const TableName_ As String = "BN_AccountSignatureHolder"

    ' Fields
    Public Const RowID As String = "RowID"
    ''' <summary>
    ''' Column-name constants; the write methods pass them to SQL_Builder as column names, so each
    ''' string must match the table's column exactly. GN_Company_ID is filled only by Insert_, from
    ''' the current company, and is what the list and check queries filter on.
    ''' </summary>
    Public Const GN_Company_ID As String = "GN_Company_ID"
    Public Const BN_Account_ID As String = "BN_Account_ID"
    Public Const BN_Customer_ID As String = "BN_Customer_ID"
    Public Const LegalPost As String = "LegalPost"
    Public Const RelationToAccountOwner As String = "RelationToAccountOwner"
    ''' <summary>
    ''' Never written by this class; it is only read, as the A.IsActive filter in the two list
    ''' queries.
    ''' </summary>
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
    ''' <summary>
    ''' Not set by Insert_; Update_ raises it by one on each call.
    ''' </summary>
    Public Const RowUpdateVersion As String = "RowUpdateVersion"
    ''' <summary>
    ''' Written only by Insert_ and left untouched by Update_.
    ''' </summary>
    Public Const UniqueIdentifierValue As String = "UniqueIdentifierValue"

    ''' <summary>
    ''' Caller-owned connection and transaction used only by the write methods; the class never
    ''' opens, closes, commits or rolls these back.
    ''' </summary>
    Private Transaction_ As SqlTransaction
    Private Connection_ As SqlConnection

    ''' <summary>
    ''' Setting this and Connection after construction is the alternative to the two-argument
    ''' constructor; the field is read at each write call, so it can be swapped between calls.
    ''' </summary>
    Public Property Transaction() As SqlTransaction
        Get
            Return Transaction_
        End Get
        Set(ByVal value As SqlTransaction)
            Transaction_ = value
        End Set
    End Property

    Public Property Connection() As SqlConnection
        Get
            Return Connection_
        End Get
        Set(ByVal value As SqlConnection)
            Connection_ = value
        End Set
    End Property


#Region "Constructors"
    ''' <summary>
    ''' Both arguments are kept as given and attached to every write command. If the connection has
    ''' a pending local transaction, SqlClient requires that same transaction on the command, or
    ''' ExecuteNonQuery fails.
    ''' </summary>
    Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
        Me.Transaction_ = _Transaction
        Me.Connection_ = _Connection
    End Sub


    ''' <summary>
    ''' Leaves Connection_ and Transaction_ as Nothing, which suits the read methods only; a write
    ''' then fails inside ExecuteNonQuery for lack of a connection and returns False with Err_
    ''' filled.
    ''' </summary>
    Public Sub New()
    End Sub
#End Region


#Region "State Functions"


    ''' <summary>
    ''' Adds one signature holder row and returns True once ExecuteNonQuery completes. Company,
    ''' inserting user and the insert date and time are filled here from session state rather than
    ''' taken as parameters.
    ''' </summary>
    Public Function Insert_(ByVal BN_Account_ID_ As Int64 _
                            , ByVal BN_Customer_ID_ As Int64 _
                            , ByVal LegalPost_ As String _
                            , ByVal RelationToAccountOwner_ As String _
                            , ByVal RowDesc_ As String _
                            , ByVal UniqueIdentifierValue_ As String _
                            ) As Boolean

        ' Starts as False so every exception path returns False.
        Insert_ = False

        ' Declared outside Try so Finally can dispose it.
        Dim cmd As New SqlCommand

        Try

            ' Both come from the logged-in session globals; a caller cannot insert a row for
            ' another company or user through this method.
            Dim GN_Company_ID_ As Integer = CurrentCompanyInfo_.RowID
            Dim InsertedBy_ As Integer = CurrentUserInfo_.RowID

            ' Date from strFarsiDate and time from MyFormatTime are client-side strings, not
            ' server time.
            Dim FDateInsert_ As String = strFarsiDate
            Dim FTimeInsert_ As String = MyFormatTime()




            ' ColumnNames and ColumnValues are matched by position: index 3 is LegalPost with
            ' LegalPost_, index 9 UniqueIdentifierValue with UniqueIdentifierValue_. Adding a
            ' column means inserting at the same index in both arrays. IsActive,
            ' InsertServerDateTime and RowUpdateVersion are not listed, so this insert does not
            ' write them.
            Dim ColumnNames() As Object = { _
                                            GN_Company_ID _
                                             , BN_Account_ID _
                                             , BN_Customer_ID _
                                             , LegalPost _
                                             , RelationToAccountOwner _
                                             , RowDesc _
                                             , InsertedBy _
                                             , FDateInsert _
                                             , FTimeInsert _
                                             , UniqueIdentifierValue _
                                          }


            Dim ColumnValues() As Object = { _
                                            GN_Company_ID_ _
                                             , BN_Account_ID_ _
                                             , BN_Customer_ID_ _
                                             , LegalPost_ _
                                             , RelationToAccountOwner_ _
                                             , RowDesc_ _
                                             , InsertedBy_ _
                                             , FDateInsert_ _
                                             , FTimeInsert_ _
                                             , UniqueIdentifierValue_ _
                                          }


            ' SQL_Builder turns the table name and the paired arrays into the INSERT command;
            ' connection, transaction and timeout are attached afterwards, so they must be set
            ' after this call.
            cmd = SQL_Builder.Build_Insert_Command(TableName_, ColumnNames, ColumnValues)


            ' Binding to the caller's transaction makes the insert commit or roll back together
            ' with the caller's other work; the timeout is 300 seconds.
            cmd.Connection = Me.Connection_
            cmd.Transaction = Me.Transaction_
            cmd.CommandTimeout = 300

            ' The affected-row count is not inspected; reaching the next line is what counts as
            ' success.
            cmd.ExecuteNonQuery()
            Insert_ = True
        Catch ex As SqlException

            ' SQL errors record the server message and a number of the form
            ' "Err.Number/ErrorCode", where Err is VB's error object populated from the caught
            ' exception.
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Insert_"


        Catch ex As Exception

            ' Other exceptions take description and number from the same Err object.
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Insert_"
        Finally
            ' Runs on success and failure; only the command is disposed, since the connection
            ' belongs to the caller.
            cmd.Dispose()

        End Try
    End Function


    ''' <summary>
    ''' Rewrites the editable columns of the row whose RowID equals RowID_ and stamps the updating
    ''' user, date, time, server time and version. Company, inserter, insert stamps, IsActive and
    ''' UniqueIdentifierValue are not in the column list, so they keep their stored values.
    ''' </summary>
    Public Function Update_(ByVal RowID_ As Int64 _
                            , ByVal BN_Account_ID_ As Int64 _
                            , ByVal BN_Customer_ID_ As Int64 _
                            , ByVal LegalPost_ As String _
                            , ByVal RelationToAccountOwner_ As String _
                            , ByVal RowDesc_ As String _
                            ) As Boolean

        Update_ = False

        Dim cmd As New SqlCommand

        Try

            Dim UpdatedBy_ As Integer = CurrentUserInfo_.RowID

            Dim FDateUpdate_ As String = strFarsiDate
            Dim FTimeUpdate_ As String = MyFormatTime()
            ' These two values are SQL expression text tagged with <<Sql_Keyword>> rather than
            ' plain data; the version expression refers to the column itself, so when it reaches
            ' the server as an expression a row at version 4 becomes 5 whatever the caller last
            ' read.
            Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
            Dim LastUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

            ' Same positional pairing as Insert_: the last two names, UpdateServerDateTime and
            ' RowUpdateVersion, take the two expression values.
            Dim ColumnNames() As Object = { _
                                            BN_Account_ID _
                                             , BN_Customer_ID _
                                             , LegalPost _
                                             , RelationToAccountOwner _
                                             , RowDesc _
                                             , UpdatedBy _
                                             , FDateUpdate _
                                             , FTimeUpdate _
                                             , UpdateServerDateTime _
                                             , RowUpdateVersion _
                                          }


            Dim ColumnValues() As Object = { _
                                            BN_Account_ID_ _
                                             , BN_Customer_ID_ _
                                             , LegalPost_ _
                                             , RelationToAccountOwner_ _
                                             , RowDesc_ _
                                             , UpdatedBy_ _
                                             , FDateUpdate_ _
                                             , FTimeUpdate_ _
                                             , UpdateServerDateTime_ _
                                             , LastUpdateVersion_ _
                                          }


            ' The WHERE text is handed to the builder verbatim and names @RowID, for which the
            ' builder receives no value; the parameter is added to the command below.
            cmd = SQL_Builder.Build_Update_Command(TableName_, ColumnNames, ColumnValues, "(RowID = @RowID)")


            cmd.Connection = Me.Connection_
            cmd.Transaction = Me.Transaction_


            ' Must be added after the builder returns, since the builder creates the command;
            ' without it the statement cannot run because @RowID has no value.
            cmd.Parameters.AddWithValue("@RowID", RowID_)



            ' The WHERE filters on RowID alone; if no row has that RowID nothing changes and the
            ' method still returns True.
            cmd.ExecuteNonQuery()

            Update_ = True
        Catch ex As SqlException

            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Update_"


        Catch ex As Exception

            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Update_"
        Finally
            cmd.Dispose()

        End Try
    End Function


    ''' <summary>
    ''' Removes the row with the given RowID on the caller's transaction; a RowID that matches
    ''' nothing still yields True.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Int64) As Boolean
        Delete_ = False

        Dim cmd As New SqlCommand
        Try
            ' One column/value pair, RowID with RowID_, is all SQL_Builder is given to pick the
            ' row.
            Dim ColumnNames() As Object = {RowID}
            Dim ColumnValues() As Object = {RowID_}

            cmd = SQL_Builder.Build_Delete_Command(TableName_, ColumnNames, ColumnValues)


            cmd.Connection = Me.Connection_
            cmd.Transaction = Me.Transaction_
            cmd.CommandTimeout = 300


            cmd.ExecuteNonQuery()

            Delete_ = True
        Catch ex As SqlException

            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Delete_"


        Catch ex As Exception

            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Delete_"
        Finally
            cmd.Dispose()

        End Try
    End Function

    ''' <summary>
    ''' Deletes by the account column alone, so every holder of the account is targeted whichever
    ''' customer it belongs to, with no company filter; an account with no holders still returns
    ''' True.
    ''' </summary>
    Public Function Delete_By_BN_Account_ID(ByVal BN_Account_ID_ As Int64) As Boolean
        Delete_By_BN_Account_ID = False

        Dim cmd As New SqlCommand
        Try
            Dim ColumnNames() As Object = {BN_Account_ID}
            Dim ColumnValues() As Object = {BN_Account_ID_}

            cmd = SQL_Builder.Build_Delete_Command(TableName_, ColumnNames, ColumnValues)


            cmd.Connection = Me.Connection_
            cmd.Transaction = Me.Transaction_
            cmd.CommandTimeout = 300

            cmd.ExecuteNonQuery()

            Delete_By_BN_Account_ID = True
        Catch ex As SqlException

            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Delete_By_BN_Account_ID"


        Catch ex As Exception

            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Delete_By_BN_Account_ID"
        Finally
            cmd.Dispose()

        End Try
    End Function

    ''' <summary>
    ''' Returns the row with RowID_ as a one-row table, a zero-row table when no row matches, and a
    ''' new DataTable with no columns if the query failed. It reads on its own connection, not
    ''' Connection_, so it does not join the caller's transaction, and it has no company filter.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Int64) As DataTable
        Dim ds As New DataSet
        Dim da As New SqlDataAdapter
        ' New connection from CnString per call; it is closed in Finally.
        Dim cn As New SqlConnection(CnString)
        Dim cmd As New SqlCommand

        Try

            cn.Open()

            cmd = SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
            cmd.Connection = cn

            cmd.CommandTimeout = 2000
            cmd.Parameters.AddWithValue("@RowID", RowID_)

            da.SelectCommand = cmd

            ' Fill places the result set in ds.Tables(0).
            da.Fill(ds)


        Catch ex As SqlException

            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
        Catch ex As Exception

            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
        Finally
            cmd.Dispose()
            da.Dispose()
            ' Close only when open, since a failure in cn.Open leaves it closed.
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try

        ' When Fill never ran, the DataSet has no tables and an empty DataTable is returned
        ' instead of Nothing, so callers can check Rows.Count without a null test.
        If ds.Tables.Count = 0 Then Return New DataTable
        Return ds.Tables(0)
    End Function


    ''' <summary>
    ''' Lists the signature holders of one account in the current company, joined with account
    ''' details, the holder's person data, the account type captions and the inserting and updating
    ''' user names. IsActive_ picks the active filter, and Where_ adds caller conditions to the
    ''' outer query.
    ''' </summary>
    Public Function Select_All(ByVal IsActive_ As ERP_Common.Enums.IsActive _
                         , ByVal BN_Account_ID_ As Int64 _
                         , ByVal Where_ As String) As DataTable

        Dim ds As New DataSet
        Dim da As New SqlDataAdapter
        Dim cn As New SqlConnection(CnString)
        Dim cmd As New SqlCommand

        Try

            Dim str_IsActive As String = ""

            ' All adds no filter, while True_ and False_ add IsActive = 1 or 0; any other enum
            ' value falls through with the empty string, the same as All.
            Select Case IsActive_
                Case ERP_Common.Enums.IsActive.All
                    str_IsActive = ""
                Case ERP_Common.Enums.IsActive.True_
                    str_IsActive = "and (A.IsActive=1)"
                Case ERP_Common.Enums.IsActive.False_
                    str_IsActive = "and (A.IsActive=0)"
            End Select

            Dim str_SQL As String = ""
            Dim str_SQL_Point As String = ""
            Dim str_Where As String = ""

            str_SQL_Point = ""
            ' Output columns after A.* use aliases such as GN_Person_ID_N and InsertedBy_N, and
            ' these aliases are the names Where_ can refer to.
            str_SQL_Point &= "SELECT A.*" & vbCrLf
            str_SQL_Point &= ",BA.AccountNo" & vbCrLf
            str_SQL_Point &= ",BA.FDateOpen" & vbCrLf
            str_SQL_Point &= ",BA.RowDesc AS BA_RowDesc" & vbCrLf
            str_SQL_Point &= ",P.RowCode AS GN_Person_ID_C" & vbCrLf
            str_SQL_Point &= ",P.RowName AS GN_Person_ID_N" & vbCrLf
            str_SQL_Point &= ",P.FatherName" & vbCrLf
            str_SQL_Point &= ",P.NationalNumber" & vbCrLf
            str_SQL_Point &= ",P.IdNumber" & vbCrLf
            str_SQL_Point &= ",P.DateOfBirth" & vbCrLf
            str_SQL_Point &= ",FAT1.Caption AS BN_Fix_AccountType1_ID_N" & vbCrLf
            str_SQL_Point &= ",FAT2.Caption AS BN_Fix_AccountType2_ID_N" & vbCrLf
            str_SQL_Point &= ",FAPT.Caption AS BN_Fix_AccountPaymentType_ID_N" & vbCrLf
            str_SQL_Point &= ",FLAT.Caption AS BN_Fix_LegalAccountType_ID_N" & vbCrLf
            str_SQL_Point &= ",LAT.RowName AS BN_LegalAccountType_ID_N" & vbCrLf
            str_SQL_Point &= ",U1.RowName AS InsertedBy_N" & vbCrLf
            str_SQL_Point &= ",U2.RowName AS UpdatedBy_N" & vbCrLf

            str_SQL_Point &= "FROM BN_AccountSignatureHolder A " & vbCrLf

            ' Person data comes through the holder's own customer (A.BN_Customer_ID), so P
            ' describes the signature holder. All joins are LEFT, so a holder whose customer,
            ' person or account lookup finds nothing still appears, with those columns null.
            str_SQL_Point &= "LEFT JOIN BN_Customer C ON A.BN_Customer_ID = C.RowID" & vbCrLf
            str_SQL_Point &= "LEFT JOIN GN_Person P ON C.GN_Person_ID = P.RowID" & vbCrLf
            str_SQL_Point &= "LEFT JOIN BN_Account BA ON A.BN_Account_ID = BA.RowID" & vbCrLf

            str_SQL_Point &= "LEFT JOIN BN_Fix_AccountType1 FAT1 ON BA.BN_Fix_AccountType1_ID = FAT1.RowID" & vbCrLf
            str_SQL_Point &= "LEFT JOIN BN_Fix_AccountType2 FAT2 ON BA.BN_Fix_AccountType2_ID = FAT2.RowID" & vbCrLf
            str_SQL_Point &= "LEFT JOIN BN_Fix_AccountPaymentType FAPT ON BA.BN_Fix_AccountPaymentType_ID = FAPT.RowID" & vbCrLf
            str_SQL_Point &= "LEFT JOIN BN_Fix_LegalAccountType FLAT ON BA.BN_Fix_LegalAccountType_ID = FLAT.RowID" & vbCrLf
            str_SQL_Point &= "LEFT JOIN BN_LegalAccountType LAT ON BA.BN_LegalAccountType_ID = LAT.RowID" & vbCrLf


            str_SQL_Point &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
            str_SQL_Point &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf

            ' Company and account are bound as parameters; only str_IsActive and Where_ are joined
            ' in as text.
            str_SQL_Point &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            str_SQL_Point &= "AND (A.BN_Account_ID = @BN_Account_ID)" & vbCrLf

            str_SQL_Point &= str_IsActive & vbCrLf


            str_SQL = ""
            ' READ UNCOMMITTED lets this read skip waiting on locks, and it also returns rows
            ' other connections have written but not yet committed.
            str_SQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            str_SQL &= "SELECT * FROM " & vbCrLf
            ' The inner query becomes derived table Q, and the outer WHERE (1=1) gives Where_
            ' something to append to: Where_ must start with AND and use Q's column names without
            ' the A., P. or BA. prefixes, e.g. "AND GN_Person_ID_N LIKE N'%x%'". An empty Where_
            ' leaves the filter as 1=1.
            str_SQL &= "(" & str_SQL_Point & ")Q" & vbCrLf
            str_SQL &= "WHERE (1=1) " & vbCrLf
            str_SQL &= Where_ & vbCrLf
            str_SQL &= "" & vbCrLf


            cn.Open()
            cmd.Connection = cn

            cmd.CommandType = CommandType.Text
            cmd.CommandText = str_SQL

            With cmd

                ' Company comes from the session; the caller supplies only the account.
                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@BN_Account_ID", BN_Account_ID_)
            End With


            da.SelectCommand = cmd

            da.Fill(ds)

        Catch ex As SqlException

            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Select_All"
        Catch ex As Exception

            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Select_All"
        Finally
            cmd.Dispose()
            da.Dispose()
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try

        If ds.Tables.Count = 0 Then Return New DataTable
        Return ds.Tables(0)
    End Function



    ''' <summary>
    ''' Lists every signature holder row of one customer in the current company, across all of that
    ''' customer's accounts, with the same IsActive_ and Where_ handling as Select_All. Unlike
    ''' Select_All, the person columns here describe each account's default owner, and RemainedPrice
    ''' from the account's last transaction is added.
    ''' </summary>
    Public Function Select_All_By_BN_Customer_ID(ByVal IsActive_ As ERP_Common.Enums.IsActive _
                         , ByVal BN_Customer_ID_ As Int64 _
                         , ByVal Where_ As String) As DataTable

        Dim ds As New DataSet
        Dim da As New SqlDataAdapter
        Dim cn As New SqlConnection(CnString)
        Dim cmd As New SqlCommand

        Try

            Dim str_IsActive As String = ""

            Select Case IsActive_
                Case ERP_Common.Enums.IsActive.All
                    str_IsActive = ""
                Case ERP_Common.Enums.IsActive.True_
                    str_IsActive = "and (A.IsActive=1)"
                Case ERP_Common.Enums.IsActive.False_
                    str_IsActive = "and (A.IsActive=0)"
            End Select

            Dim str_SQL As String = ""
            Dim str_SQL_Point As String = ""
            Dim str_Where As String = ""

            str_SQL_Point = ""
            str_SQL_Point &= "SELECT A.*" & vbCrLf

            str_SQL_Point &= ",BA.AccountNo" & vbCrLf
            str_SQL_Point &= ",BA.FDateOpen" & vbCrLf
            str_SQL_Point &= ",BA.RowDesc AS BA_RowDesc" & vbCrLf

            str_SQL_Point &= ",P.RowCode AS GN_Person_ID_C" & vbCrLf
            str_SQL_Point &= ",P.RowName AS GN_Person_ID_N" & vbCrLf
            str_SQL_Point &= ",P.FatherName" & vbCrLf
            str_SQL_Point &= ",P.NationalNumber" & vbCrLf
            str_SQL_Point &= ",P.IdNumber" & vbCrLf
            str_SQL_Point &= ",P.DateOfBirth" & vbCrLf

            str_SQL_Point &= ",FAT1.Caption AS BN_Fix_AccountType1_ID_N" & vbCrLf
            str_SQL_Point &= ",FAT2.Caption AS BN_Fix_AccountType2_ID_N" & vbCrLf
            str_SQL_Point &= ",FAPT.Caption AS BN_Fix_AccountPaymentType_ID_N" & vbCrLf
            str_SQL_Point &= ",FLAT.Caption AS BN_Fix_LegalAccountType_ID_N" & vbCrLf

            str_SQL_Point &= ",LAT.RowName AS BN_LegalAccountType_ID_N" & vbCrLf

            ' Taken from the transaction row that BN_Account.BN_AccountTransaction_ID_Last points
            ' to; null when that link finds nothing.
            str_SQL_Point &= ",BAT.RemainedPrice" & vbCrLf

            str_SQL_Point &= ",U1.RowName AS InsertedBy_N" & vbCrLf
            str_SQL_Point &= ",U2.RowName AS UpdatedBy_N" & vbCrLf

            str_SQL_Point &= "FROM BN_AccountSignatureHolder A " & vbCrLf

            str_SQL_Point &= "LEFT JOIN BN_Account BA ON A.BN_Account_ID = BA.RowID" & vbCrLf

            ' Only owner rows with IsDefaultOwner = 'True' join; if an account has more than one
            ' such row, each holder row appears once per matching owner, and with none the person
            ' columns are null.
            str_SQL_Point &= "LEFT JOIN BN_AccountOwner BAO ON BA.RowID = BAO.BN_Account_ID AND BAO.IsDefaultOwner = 'True'" & vbCrLf

            str_SQL_Point &= "LEFT JOIN BN_Customer C ON BAO.BN_Customer_ID = C.RowID" & vbCrLf
            str_SQL_Point &= "LEFT JOIN GN_Person P ON C.GN_Person_ID = P.RowID" & vbCrLf

            str_SQL_Point &= "LEFT JOIN BN_Fix_AccountType1 FAT1 ON BA.BN_Fix_AccountType1_ID = FAT1.RowID" & vbCrLf
            str_SQL_Point &= "LEFT JOIN BN_Fix_AccountType2 FAT2 ON BA.BN_Fix_AccountType2_ID = FAT2.RowID" & vbCrLf
            str_SQL_Point &= "LEFT JOIN BN_Fix_AccountPaymentType FAPT ON BA.BN_Fix_AccountPaymentType_ID = FAPT.RowID" & vbCrLf
            str_SQL_Point &= "LEFT JOIN BN_Fix_LegalAccountType FLAT ON BA.BN_Fix_LegalAccountType_ID = FLAT.RowID" & vbCrLf

            str_SQL_Point &= "LEFT JOIN BN_LegalAccountType LAT ON BA.BN_LegalAccountType_ID = LAT.RowID" & vbCrLf

            str_SQL_Point &= "LEFT JOIN BN_AccountTransaction BAT ON BA.BN_AccountTransaction_ID_Last = BAT.RowID" & vbCrLf

            str_SQL_Point &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
            str_SQL_Point &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf

            str_SQL_Point &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            ' Filters on the holder's customer, while C and P above come from the owner, so the
            ' customer asked for and the person shown can differ.
            str_SQL_Point &= "AND (A.BN_Customer_ID = @BN_Customer_ID)" & vbCrLf

            str_SQL_Point &= str_IsActive & vbCrLf


            str_SQL = ""
            str_SQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            str_SQL &= "SELECT * FROM " & vbCrLf
            str_SQL &= "(" & str_SQL_Point & ")Q" & vbCrLf
            str_SQL &= "WHERE (1=1) " & vbCrLf
            str_SQL &= Where_ & vbCrLf
            str_SQL &= "" & vbCrLf


            cn.Open()
            cmd.Connection = cn

            cmd.CommandType = CommandType.Text
            cmd.CommandText = str_SQL

            With cmd

                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@BN_Customer_ID", BN_Customer_ID_)
            End With


            da.SelectCommand = cmd

            da.Fill(ds)

        Catch ex As SqlException

            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Select_All_By_BN_Customer_ID"
        Catch ex As Exception

            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Select_All_By_BN_Customer_ID"
        Finally
            cmd.Dispose()
            da.Dispose()
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try

        If ds.Tables.Count = 0 Then Return New DataTable
        Return ds.Tables(0)
    End Function


    ''' <summary>
    ''' Returns True when no other row in the current company pairs this customer with this account.
    ''' RowID_ is the row to leave out: when editing row 40 of account 7 and customer 12, passing 40
    ''' ignores that row itself, so the count is 0 and the result True; any other RowID_ counts row
    ''' 40 and returns False.
    ''' </summary>
    Public Function IsUnique_BN_Customer_ID(ByVal BN_Customer_ID_ As Int64, ByVal BN_Account_ID_ As Int64 _
                               , ByVal RowID_ As Int64) As Boolean

        ' Stays False on any exception, so a failed check reads the same as "not unique"; Err_
        ' tells the two apart.
        IsUnique_BN_Customer_ID = False


        Dim cn As New SqlConnection(CnString)
        Dim cmd As New SqlCommand

        Try

            Dim Sql As String = ""


            ' Because of READ UNCOMMITTED, uncommitted rows count too, including ones the caller
            ' has written on a still-open Transaction_, even though this check runs on a separate
            ' connection.
            Sql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Sql &= "SELECT COUNT(*) " & vbCrLf
            Sql &= "FROM BN_AccountSignatureHolder A" & vbCrLf
            Sql &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            Sql &= "AND (A.BN_Account_ID = @BN_Account_ID)" & vbCrLf
            Sql &= "AND (A.BN_Customer_ID = @BN_Customer_ID)" & vbCrLf
            Sql &= "AND (A.RowID <> @RowID)" & vbCrLf
            Sql &= "" & vbCrLf


            cn.Open()
            cmd.Connection = cn
            cmd.CommandTimeout = 2000

            cmd.CommandType = CommandType.Text
            cmd.CommandText = Sql

            With cmd

                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@BN_Customer_ID", BN_Customer_ID_)
                .Parameters.AddWithValue("@BN_Account_ID", BN_Account_ID_)
                .Parameters.AddWithValue("@RowID", RowID_)

            End With


            ' Validating.GetNumericValue is given 0 as its fallback for the scalar; a count of
            ' exactly 0 means unique.
            If System.Convert.ToInt64(Validating.GetNumericValue(cmd.ExecuteScalar, 0D)) = 0 Then
                IsUnique_BN_Customer_ID = True
            Else
                IsUnique_BN_Customer_ID = False
            End If

        Catch ex As SqlException

            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "IsUnique_BN_Customer_ID"
        Catch ex As Exception

            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "IsUnique_BN_Customer_ID"
        Finally
            ' Drops the command reference and closes the connection only if Open succeeded.
            cmd = Nothing
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try

        Return IsUnique_BN_Customer_ID
    End Function

    ''' <summary>
    ''' Returns True when the customer is a signature holder on at least one account of the current
    ''' company, whatever the account or IsActive value; on any failure it returns False, the same
    ''' as "not found".
    ''' </summary>
    Public Function IsExist_BN_Customer_ID(ByVal BN_Customer_ID_ As Int64) As Boolean

        IsExist_BN_Customer_ID = False


        Dim cn As New SqlConnection(CnString)
        Dim cmd As New SqlCommand

        Try

            Dim Sql As String = ""


            Sql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Sql &= "SELECT COUNT(*) " & vbCrLf
            Sql &= "FROM BN_AccountSignatureHolder A" & vbCrLf
            Sql &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            Sql &= "AND (A.BN_Customer_ID = @BN_Customer_ID) " & vbCrLf
            Sql &= "" & vbCrLf


            cn.Open()
            cmd.Connection = cn
            cmd.CommandTimeout = 2000

            cmd.CommandType = CommandType.Text
            cmd.CommandText = Sql

            With cmd

                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@BN_Customer_ID", BN_Customer_ID_)

            End With


            ' Any count above zero, e.g. 3 rows on different accounts, gives True.
            If System.Convert.ToInt64(Validating.GetNumericValue(cmd.ExecuteScalar, 0D)) > 0 Then
                IsExist_BN_Customer_ID = True
            Else
                IsExist_BN_Customer_ID = False
            End If

        Catch ex As SqlException

            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "IsExist_BN_Customer_ID"
        Catch ex As Exception

            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "IsExist_BN_Customer_ID"
        Finally
            cmd = Nothing
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try

        Return IsExist_BN_Customer_ID
    End Function

#End Region


End Class
End Namespace
