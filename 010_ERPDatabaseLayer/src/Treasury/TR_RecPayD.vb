Imports System.Data.SqlClient
Namespace Treasury
Public Class TR_RecPayD
    ''' <summary>
    ''' Prefixed to the method name in every ErrRutine value written to PublicVariables.Err_, so a
    ''' failure in Insert_ is recorded as this string followed by "Insert_".
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Treasury.TR_RecPayD."

#Region "DB Columns const"
    ''' <summary>
    ''' Insert_, Delete_ and Select_By_RowID pass this name to the SQL builder. Select_All,
    ''' Get_Count_RowID and Get_TR_Fix_RecPayDType_ID spell TR_RecPayD literally in their SQL, so
    ''' renaming the table means changing both.
    ''' </summary>
    Public Const TableName_ As String = "TR_RecPayD"

    ''' <summary>
    ''' Insert_ and Delete_ pass these constants to the SQL builder as column names, so each value
    ''' must match a real column of the table.
    ''' </summary>
    Public Const RowID As String = "RowID"
    Public Const GN_Company_ID As String = "GN_Company_ID"
    Public Const TR_RecPayH_ID As String = "TR_RecPayH_ID"
    Public Const TR_Fix_RecPayDType_ID As String = "TR_Fix_RecPayDType_ID" 'ERP_Common.Enums.TR_Fix_RecPayDType
    Public Const RecordRowID As String = "RecordRowID"
    Public Const RowDesc As String = "RowDesc"

    ''' <summary>
    ''' Of these audit columns, this class writes only InsertedBy, FDateInsert and FTimeInsert, and
    ''' only in Insert_. It sets none of the others.
    ''' </summary>
    Public Const InsertedBy As String = "InsertedBy"
    Public Const UpdatedBy As String = "UpdatedBy"
    Public Const FDateInsert As String = "FDateInsert"
    Public Const FDateUpdate As String = "FDateUpdate"
    Public Const FTimeInsert As String = "FTimeInsert"
    Public Const FTimeUpdate As String = "FTimeUpdate"
    Public Const InsertServerDateTime As String = "InsertServerDateTime"
    Public Const UpdateServerDateTime As String = "UpdateServerDateTime"
    Public Const RowUpdateVersion As String = "RowUpdateVersion"
    Public Const UniqueIdentifierValue As String = "UniqueIdentifierValue" 'شماره یکتا برای جلوگیری از ثبت اسناد تکراری

#End Region

    ''' <summary>
    ''' Only Insert_ and Delete_ use these two fields. Each select method declares a local
    ''' Connection_ that shadows the field and opens its own connection from CnString, outside any
    ''' transaction held here.
    ''' </summary>
    Private Transaction_ As SqlClient.SqlTransaction
    Private Connection_ As SqlClient.SqlConnection

    Public Property Transaction() As SqlClient.SqlTransaction
        Get
            Return Transaction_
        End Get
        Set(ByVal Value As SqlClient.SqlTransaction)
            Transaction_ = Value
        End Set
    End Property

    Public Property Connection() As SqlClient.SqlConnection
        Get
            Return Connection_
        End Get
        Set(ByVal Value As SqlClient.SqlConnection)
            Connection_ = Value
        End Set
    End Property

    ''' <summary>
    ''' Use this constructor for writes. After the parameterless one both fields stay Nothing, so
    ''' Insert_ and Delete_ fail, record the error and return False until the properties are set.
    ''' </summary>
    Public Sub New(ByVal _Transaction As SqlClient.SqlTransaction, ByVal _Connection As SqlClient.SqlConnection)
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Adds one detail row under a header. RecordRowID_ is read according to the row's type, and
    ''' Select_All later uses it to find the source record. Returns True on success; every failure
    ''' is recorded in Err_ and comes back as False rather than an exception.
    ''' </summary>
    Public Function Insert_(ByVal TR_Fix_RecPayDType_ID_ As ERP_Common.Enums.TR_Fix_RecPayDType, ByVal TR_RecPayH_ID_ As Int64, ByVal RecordRowID_ As Int64, ByVal RowDesc_ As String, ByVal UniqueIdentifierValue_ As String) As Boolean
        Insert_ = False
        Dim Comm_ As New SqlClient.SqlCommand
        Dim Result_ As Int32
        Try

            ' Company, user, date and time come from the current session and clock, not from the
            ' caller, so the same call stamps different values for different logged-in users.
            Dim GN_Company_ID_ As Int32 = ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID
            Dim InsertedBy_ As Int32 = ERP_Common.PublicVariables.CurrentUserInfo_.RowID
            Dim FDateInsert_ As String = WelmeviaLibrary.FarsiDate.strFarsiDate
            Dim FTimeInsert_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()
            ' Columns_ and Values_ are paired by position. For example, index 1 pairs the
            ' TR_Fix_RecPayDType_ID column with the enum argument, so a new column must go in at
            ' the same index in both arrays.
            Dim Columns_() As Object = {GN_Company_ID, TR_Fix_RecPayDType_ID, RecordRowID, TR_RecPayH_ID, RowDesc, UniqueIdentifierValue, InsertedBy, FDateInsert, FTimeInsert}
            Dim Values_() As Object = {GN_Company_ID_, TR_Fix_RecPayDType_ID_, RecordRowID_, TR_RecPayH_ID_, RowDesc_, UniqueIdentifierValue_, InsertedBy_, FDateInsert_, FTimeInsert_}

            Comm_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Insert_Command(TableName_, Columns_, Values_)
            Comm_.Connection = Connection_
            Comm_.Transaction = Transaction_
            ' ADO.NET requires Connection_ to be open and Transaction_, when set, to belong to
            ' that connection. Otherwise this call throws and the generic handler below records
            ' it.
            Result_ = Comm_.ExecuteNonQuery()
            ' True only when the server reports at least one affected row. A statement that runs
            ' but inserts nothing leaves the result False with no error recorded.
            If Result_ > 0 Then
                Insert_ = True
            End If
        Catch ex As SqlClient.SqlException
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Insert_"
            End With
        Catch ex As Exception
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Insert_"
            End With
        Finally
            ' The command is disposed on every path. The caller owns the connection and
            ' transaction, so neither is closed here.
            Comm_.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Deletes at most the rows whose RowID equals RowID_, on the caller's connection and
    ''' transaction. When no row matches, the result is False and Err_ is left untouched, so False
    ''' alone does not tell a missing row from a failure.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Int64) As Boolean
        Delete_ = False
        Dim Comm_ As New SqlClient.SqlCommand
        Dim Result_ As Int32
        Try
            Dim Columns_() As Object = {RowID}
            Dim Values_() As Object = {RowID_}
            Comm_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Delete_Command(TableName_, Columns_, Values_)
            Comm_.Connection = Connection_
            Comm_.Transaction = Transaction_
            ' The same preconditions as in Insert_ apply: an open Connection_, and a Transaction_
            ' that belongs to it when one is set.
            Result_ = Comm_.ExecuteNonQuery()
            If Result_ > 0 Then
                Delete_ = True
            End If
        Catch ex As SqlClient.SqlException
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Delete_"
            End With
        Catch ex As Exception
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Delete_"
            End With
        Finally
            Comm_.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Reads one row by key on a fresh connection. It does not see the caller's transaction, and
    ''' any error is recorded and then rethrown.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Int64) As DataTable
        Dim Ds_ As New DataSet
        Dim Da_ As New SqlDataAdapter
        Dim Connection_ As New SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim Comm_ As New SqlClient.SqlCommand
        Try
            Connection_.Open()
            ' The filter string contains the @RowID placeholder, which is bound on the next
            ' statements. The builder's command is used in place of the one created above.
            Comm_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
            Comm_.Connection = Connection_
            Comm_.Parameters.AddWithValue("@RowID", RowID_)
            Da_.SelectCommand = Comm_
            Da_.Fill(Ds_)
        Catch ex As SqlClient.SqlException
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
            Throw
        Catch ex As Exception
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
            Throw
        Finally
            Comm_.Dispose()
            Da_.Dispose()
            ' The connection is closed only if Open succeeded, which also covers a failure inside
            ' Open itself.
            If Connection_.State = ConnectionState.Open Then Connection_.Close()
        End Try
        ' Returns the first result table. When RowID_ matches nothing, this is an empty table with
        ' the table's columns.
        Return Ds_.Tables(0)
    End Function

    ''' <summary>
    ''' Lists every detail row of one header. Each row gets its type name, a readable ItemDesc and
    ''' an ItemTot taken from the source record that the row's type and RecordRowID point to. Where_
    ''' is applied to the outer wrapped query.
    ''' </summary>
    Public Function Select_All(ByVal TR_RecPayH_ID_ As Int64, ByVal Where_ As String) As DataTable
        Dim Ds_ As New DataSet
        Dim Da_ As New SqlDataAdapter
        Dim Connection_ As New SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim Comm_ As New SqlClient.SqlCommand
        Try
            Dim Sel_ As String = ""
            Sel_ += "SELECT A.*" & vbNewLine
            ' Comes from a left join on the fixed type table, so a type ID missing from that table
            ' gives NULL here but still returns the row.
            Sel_ += ",FRPDT.RowName AS TR_Fix_RecPayDType_ID_N" & vbNewLine
            ' ItemDesc picks one join chain by type ID. For example, a row of type 22 with
            ' RecordRowID 15 joins TR_Cash row 15 as C_22 and yields the cash type name, the
            ' literal text and that row's DocNo.
            Sel_ += ",CASE " & vbNewLine
            ' The received-cheque types 1, 6, 23, 26 and 27 take serial, bank name and branch name
            ' from the cheque header. Serial is concatenated without CAST, while the other
            ' branches cast their numbers to NVARCHAR.
            Sel_ += vbTab & "WHEN A.TR_Fix_RecPayDType_ID = 1 THEN FCT_1.RowName + N' ' + N'شماره ' + CRH_1.Serial  + N' ' + CRH_1.BankName + N' ' + CRH_1.ShobeName  " & vbNewLine
            Sel_ += vbTab & "WHEN A.TR_Fix_RecPayDType_ID = 2 THEN FST_2.RowName + N' ' + N'شماره ' + CAST(SH_2.Serial AS NVARCHAR(100)) " & vbNewLine
            Sel_ += vbTab & "WHEN A.TR_Fix_RecPayDType_ID = 3 THEN FCT_3.RowName + N' ' + N'شماره ' + CAST(C_3.DocNo AS NVARCHAR(100)) " & vbNewLine
            ' The paid-cheque types 4, 20 and 25 take the serial from the cheque book page and
            ' append the bank account name reached through the book.
            Sel_ += vbTab & "WHEN A.TR_Fix_RecPayDType_ID = 4 THEN FCT_4.RowName + N' ' + N'شماره ' + CAST(CBP_4.Serial AS NVARCHAR(100)) + N' ' + BA_4.RowName " & vbNewLine
            Sel_ += vbTab & "WHEN A.TR_Fix_RecPayDType_ID = 5 THEN FST_5.RowName + N' ' + N'شماره ' + CAST(SH_5.Serial AS NVARCHAR(100)) " & vbNewLine
            Sel_ += vbTab & "WHEN A.TR_Fix_RecPayDType_ID = 6 THEN FCT_6.RowName + N' ' + N'شماره ' + CRH_6.Serial  + N' ' + CRH_6.BankName + N' ' + CRH_6.ShobeName " & vbNewLine
            Sel_ += vbTab & "WHEN A.TR_Fix_RecPayDType_ID = 20 THEN  FCT_20.RowName + N' ' + N'شماره ' + CAST(CBP_20.Serial AS NVARCHAR(100)) + N' ' + BA_20.RowName " & vbNewLine
            Sel_ += vbTab & "WHEN A.TR_Fix_RecPayDType_ID = 21 THEN  FST_21.RowName + N' ' + N'شماره ' + CAST(SH_21.Serial AS NVARCHAR(100)) " & vbNewLine
            Sel_ += vbTab & "WHEN A.TR_Fix_RecPayDType_ID = 22 THEN  FCT_22.RowName + N' ' + N'شماره ' + CAST(C_22.DocNo AS NVARCHAR(100)) " & vbNewLine
            Sel_ += vbTab & "WHEN A.TR_Fix_RecPayDType_ID = 23 THEN  FCT_23.RowName + N' ' + N'شماره ' + CRH_23.Serial  + N' ' + CRH_23.BankName + N' ' + CRH_23.ShobeName " & vbNewLine
            Sel_ += vbTab & "WHEN A.TR_Fix_RecPayDType_ID = 24 THEN  FST_24.RowName + N' ' + N'شماره ' + CAST(SH_24.Serial AS NVARCHAR(100)) " & vbNewLine
            Sel_ += vbTab & "WHEN A.TR_Fix_RecPayDType_ID = 25 THEN  FCT_25.RowName + N' ' + N'شماره ' + CAST(CBP_25.Serial AS NVARCHAR(100)) + N' ' + BA_25.RowName " & vbNewLine
            Sel_ += vbTab & "WHEN A.TR_Fix_RecPayDType_ID = 26 THEN  FCT_26.RowName + N' ' + N'شماره ' + CRH_26.Serial  + N' ' + CRH_26.BankName + N' ' + CRH_26.ShobeName " & vbNewLine
            Sel_ += vbTab & "WHEN A.TR_Fix_RecPayDType_ID = 27 THEN  FCT_27.RowName + N' ' + N'شماره ' + CRH_27.Serial  + N' ' + CRH_27.BankName + N' ' + CRH_27.ShobeName " & vbNewLine
            Sel_ += vbTab & "WHEN A.TR_Fix_RecPayDType_ID = 28 THEN  BTT_28.RowName + N' ' + N'شماره ' + CAST(BT_28.DocNo AS NVARCHAR(100)) " & vbNewLine
            Sel_ += vbTab & "WHEN A.TR_Fix_RecPayDType_ID = 29 THEN  BTT_29.RowName + N' ' + N'شماره ' + CAST(BT_29.DocNo AS NVARCHAR(100)) " & vbNewLine
            ' Types 30 and 31 have no type table of their own, so a fixed literal label stands in
            ' front of the DocNo.
            Sel_ += vbTab & "WHEN A.TR_Fix_RecPayDType_ID = 30 THEN  N'برگه انتقال' + N' ' + N'شماره ' + CAST(BTB_30.DocNo AS NVARCHAR(100)) " & vbNewLine
            Sel_ += vbTab & "WHEN A.TR_Fix_RecPayDType_ID = 31 THEN  N'برگه انتقال' + N' ' + N'شماره ' + CAST(CTC_31.DocNo AS NVARCHAR(100)) " & vbNewLine
            ' A type ID not listed in this CASE gives NULL. With SQL Server's default
            ' concatenation setting, a NULL in any joined part, such as a missing branch name,
            ' also makes the whole ItemDesc NULL.
            Sel_ += "END AS ItemDesc" & vbNewLine
            ' The sources for the amount differ by type. Received cheques and safte types use the
            ' header total, while paid cheques use the detail row CPD. Cash, bank transactions and
            ' transfers use their own row's Tot.
            Sel_ += ",CASE " & vbNewLine
            Sel_ += vbTab & "WHEN A.TR_Fix_RecPayDType_ID = 1 THEN CRH_1.Tot" & vbNewLine
            Sel_ += vbTab & "WHEN A.TR_Fix_RecPayDType_ID = 2 THEN SH_2.Tot" & vbTab & vbNewLine
            Sel_ += vbTab & "WHEN A.TR_Fix_RecPayDType_ID = 3 THEN C_3.Tot" & vbNewLine
            Sel_ += vbTab & "WHEN A.TR_Fix_RecPayDType_ID = 4 THEN CPD_4.Tot" & vbNewLine
            Sel_ += vbTab & "WHEN A.TR_Fix_RecPayDType_ID = 5 THEN SH_5.Tot" & vbNewLine
            Sel_ += vbTab & "WHEN A.TR_Fix_RecPayDType_ID = 6 THEN CRH_6.Tot" & vbNewLine
            Sel_ += vbTab & "WHEN A.TR_Fix_RecPayDType_ID = 20 THEN CPD_20.Tot" & vbNewLine
            Sel_ += vbTab & "WHEN A.TR_Fix_RecPayDType_ID = 21 THEN SH_21.Tot" & vbNewLine
            Sel_ += vbTab & "WHEN A.TR_Fix_RecPayDType_ID = 22 THEN C_22.Tot" & vbNewLine
            Sel_ += vbTab & "WHEN A.TR_Fix_RecPayDType_ID = 23 THEN CRH_23.Tot" & vbNewLine
            Sel_ += vbTab & "WHEN A.TR_Fix_RecPayDType_ID = 24 THEN SH_24.Tot" & vbNewLine
            Sel_ += vbTab & "WHEN A.TR_Fix_RecPayDType_ID = 25 THEN CPD_25.Tot" & vbNewLine
            Sel_ += vbTab & "WHEN A.TR_Fix_RecPayDType_ID = 26 THEN CRH_26.Tot" & vbNewLine
            Sel_ += vbTab & "WHEN A.TR_Fix_RecPayDType_ID = 27 THEN CRH_27.Tot" & vbNewLine
            Sel_ += vbTab & "WHEN A.TR_Fix_RecPayDType_ID = 28 THEN BT_28.Tot" & vbNewLine
            Sel_ += vbTab & "WHEN A.TR_Fix_RecPayDType_ID = 29 THEN BT_29.Tot" & vbNewLine
            Sel_ += vbTab & "WHEN A.TR_Fix_RecPayDType_ID = 30 THEN BTB_30.Tot" & vbNewLine
            Sel_ += vbTab & "WHEN A.TR_Fix_RecPayDType_ID = 31 THEN CTC_31.Tot" & vbNewLine
            Sel_ += "END AS ItemTot" & vbNewLine
            Sel_ += "" & vbNewLine
            Sel_ += "FROM TR_RecPayD A" & vbNewLine
            ' Every source type has its own set of aliases, suffixed with the type ID, so that
            ' tables used by several types, such as TR_ChequeRecD for 1, 6, 23, 26 and 27, can be
            ' joined independently.
            Sel_ += "LEFT JOIN TR_Fix_RecPayDType FRPDT ON A.TR_Fix_RecPayDType_ID = FRPDT.RowID" & vbNewLine
            Sel_ += "" & vbNewLine
            ' Adding the type ID to the join condition is what keeps RecordRowID unambiguous. A
            ' type-4 row with RecordRowID 9 matches CPD_4 only, because without that condition row
            ' 9 of every other source table would also join and feed the wrong CASE branch.
            Sel_ += "LEFT JOIN TR_ChequePayD CPD_20 ON A.RecordRowID = CPD_20.RowID AND A.TR_Fix_RecPayDType_ID = 20" & vbNewLine
            ' Walks from the paid-cheque detail to its header, then its book page, its book and
            ' the bank account. The later joins produce NULL whenever CPD_20 did not match.
            Sel_ += "LEFT JOIN TR_ChequePayH CPH_20 ON CPD_20.TR_ChequePayH_ID = CPH_20.RowID" & vbNewLine
            Sel_ += "LEFT JOIN TR_ChequeBookPage CBP_20 ON CPH_20.TR_ChequeBookPage_ID = CBP_20.RowID" & vbNewLine
            Sel_ += "LEFT JOIN TR_ChequeBook CB_20 ON CBP_20.TR_ChequeBook_ID = CB_20.RowID" & vbNewLine
            Sel_ += "LEFT JOIN TR_BankAccount BA_20 ON CB_20.TR_BankAccount_ID = BA_20.RowID" & vbNewLine
            Sel_ += "LEFT JOIN TR_Fix_ChequeType FCT_20 ON CPD_20.TR_Fix_ChequeType_ID = FCT_20.RowID" & vbNewLine
            Sel_ += "" & vbNewLine
            ' Each safte row chains detail, then header, then safte type. Both the description and
            ' the total come from the header SH.
            Sel_ += "LEFT JOIN TR_SafteD SD_21 ON A.RecordRowID = SD_21.RowID AND A.TR_Fix_RecPayDType_ID = 21" & vbNewLine
            Sel_ += "LEFT JOIN TR_SafteH SH_21 ON SD_21.TR_SafteH_ID = SH_21.RowID" & vbNewLine
            Sel_ += "LEFT JOIN TR_Fix_SafteType FST_21 ON SH_21.TR_Fix_SafteType_ID = FST_21.RowID" & vbNewLine
            Sel_ += "" & vbNewLine
            Sel_ += "LEFT JOIN TR_Cash C_22 ON A.RecordRowID = C_22.RowID AND A.TR_Fix_RecPayDType_ID = 22" & vbNewLine
            Sel_ += "LEFT JOIN TR_Fix_CashType FCT_22 ON C_22.TR_Fix_CashType_ID = FCT_22.RowID" & vbNewLine
            Sel_ += "" & vbNewLine
            Sel_ += "LEFT JOIN TR_ChequeRecD CRD_23 ON A.RecordRowID = CRD_23.RowID AND A.TR_Fix_RecPayDType_ID = 23" & vbNewLine
            Sel_ += "LEFT JOIN TR_ChequeRecH CRH_23 ON CRD_23.TR_ChequeRecH_ID = CRH_23.RowID" & vbNewLine
            Sel_ += "LEFT JOIN TR_Fix_ChequeType FCT_23 ON CRD_23.TR_Fix_ChequeType_ID = FCT_23.RowID" & vbNewLine
            Sel_ += "" & vbNewLine
            Sel_ += "LEFT JOIN TR_SafteD SD_24 ON A.RecordRowID = SD_24.RowID AND A.TR_Fix_RecPayDType_ID = 24" & vbNewLine
            Sel_ += "LEFT JOIN TR_SafteH SH_24 ON SD_24.TR_SafteH_ID = SH_24.RowID" & vbNewLine
            Sel_ += "LEFT JOIN TR_Fix_SafteType FST_24 ON SH_24.TR_Fix_SafteType_ID = FST_24.RowID" & vbNewLine
            Sel_ += "" & vbNewLine
            Sel_ += "LEFT JOIN TR_ChequePayD CPD_25 ON A.RecordRowID = CPD_25.RowID AND A.TR_Fix_RecPayDType_ID = 25" & vbNewLine
            Sel_ += "LEFT JOIN TR_ChequePayH CPH_25 ON CPD_25.TR_ChequePayH_ID = CPH_25.RowID" & vbNewLine
            Sel_ += "LEFT JOIN TR_ChequeBookPage CBP_25 ON CPH_25.TR_ChequeBookPage_ID = CBP_25.RowID" & vbNewLine
            Sel_ += "LEFT JOIN TR_ChequeBook CB_25 ON CBP_25.TR_ChequeBook_ID = CB_25.RowID" & vbNewLine
            Sel_ += "LEFT JOIN TR_BankAccount BA_25 ON CB_25.TR_BankAccount_ID = BA_25.RowID" & vbNewLine
            Sel_ += "LEFT JOIN TR_Fix_ChequeType FCT_25 ON CPD_25.TR_Fix_ChequeType_ID = FCT_25.RowID" & vbNewLine
            Sel_ += "" & vbNewLine
            Sel_ += "LEFT JOIN TR_ChequeRecD CRD_26 ON A.RecordRowID = CRD_26.RowID AND A.TR_Fix_RecPayDType_ID = 26" & vbNewLine
            Sel_ += "LEFT JOIN TR_ChequeRecH CRH_26 ON CRD_26.TR_ChequeRecH_ID = CRH_26.RowID" & vbNewLine
            Sel_ += "LEFT JOIN TR_Fix_ChequeType FCT_26 ON CRD_26.TR_Fix_ChequeType_ID = FCT_26.RowID" & vbNewLine
            Sel_ += "" & vbNewLine
            Sel_ += "LEFT JOIN TR_ChequeRecD CRD_27 ON A.RecordRowID = CRD_27.RowID AND A.TR_Fix_RecPayDType_ID = 27" & vbNewLine
            Sel_ += "LEFT JOIN TR_ChequeRecH CRH_27 ON CRD_27.TR_ChequeRecH_ID = CRH_27.RowID" & vbNewLine
            Sel_ += "LEFT JOIN TR_Fix_ChequeType FCT_27 ON CRD_27.TR_Fix_ChequeType_ID = FCT_27.RowID" & vbNewLine
            Sel_ += "" & vbNewLine
            ' Types 28 and 29 both read TR_BankTransaction, but under separate aliases so that
            ' each CASE branch sees only its own match.
            Sel_ += "LEFT JOIN TR_BankTransaction BT_28 ON A.RecordRowID = BT_28.RowID AND A.TR_Fix_RecPayDType_ID = 28" & vbNewLine
            Sel_ += "LEFT JOIN TR_Fix_BankTransactionType BTT_28 ON BT_28.TR_Fix_BankTransactionType_ID = BTT_28.RowID" & vbNewLine
            Sel_ += "" & vbNewLine
            Sel_ += "LEFT JOIN TR_BankTransaction BT_29 ON A.RecordRowID = BT_29.RowID AND A.TR_Fix_RecPayDType_ID = 29" & vbNewLine
            Sel_ += "LEFT JOIN TR_Fix_BankTransactionType BTT_29 ON BT_29.TR_Fix_BankTransactionType_ID = BTT_29.RowID" & vbNewLine
            Sel_ += "" & vbNewLine
            Sel_ += "LEFT JOIN TR_BankToBank BTB_30 ON A.RecordRowID = BTB_30.RowID AND A.TR_Fix_RecPayDType_ID = 30" & vbNewLine
            Sel_ += "LEFT JOIN TR_CofferToCoffer CTC_31 ON A.RecordRowID = CTC_31.RowID AND A.TR_Fix_RecPayDType_ID = 31" & vbNewLine
            Sel_ += "" & vbNewLine

            ' The joins for types 1 to 6 come after those for 20 to 31. Each depends only on A, so
            ' their order does not change the result.
            Sel_ += "LEFT JOIN TR_ChequeRecD CRD_1 ON A.RecordRowID = CRD_1.RowID AND A.TR_Fix_RecPayDType_ID = 1" & vbNewLine
            Sel_ += "LEFT JOIN TR_ChequeRecH CRH_1 ON CRD_1.TR_ChequeRecH_ID = CRH_1.RowID" & vbNewLine
            Sel_ += "LEFT JOIN TR_Fix_ChequeType FCT_1 ON CRD_1.TR_Fix_ChequeType_ID = FCT_1.RowID" & vbNewLine
            Sel_ += "" & vbNewLine
            Sel_ += "LEFT JOIN TR_SafteD SD_2 ON A.RecordRowID = SD_2.RowID AND A.TR_Fix_RecPayDType_ID = 2" & vbNewLine
            Sel_ += "LEFT JOIN TR_SafteH SH_2 ON SD_2.TR_SafteH_ID = SH_2.RowID" & vbNewLine
            Sel_ += "LEFT JOIN TR_Fix_SafteType FST_2 ON SH_2.TR_Fix_SafteType_ID = FST_2.RowID" & vbNewLine
            Sel_ += "" & vbNewLine
            Sel_ += "LEFT JOIN TR_Cash C_3 ON A.RecordRowID = C_3.RowID AND A.TR_Fix_RecPayDType_ID = 3" & vbNewLine
            Sel_ += "LEFT JOIN TR_Fix_CashType FCT_3 ON C_3.TR_Fix_CashType_ID = FCT_3.RowID" & vbNewLine
            Sel_ += "" & vbNewLine
            Sel_ += "LEFT JOIN TR_ChequePayD CPD_4 ON A.RecordRowID = CPD_4.RowID AND A.TR_Fix_RecPayDType_ID = 4" & vbNewLine
            Sel_ += "LEFT JOIN TR_ChequePayH CPH_4 ON CPD_4.TR_ChequePayH_ID = CPH_4.RowID" & vbNewLine
            Sel_ += "LEFT JOIN TR_ChequeBookPage CBP_4 ON CPH_4.TR_ChequeBookPage_ID = CBP_4.RowID" & vbNewLine
            Sel_ += "LEFT JOIN TR_ChequeBook CB_4 ON CBP_4.TR_ChequeBook_ID = CB_4.RowID" & vbNewLine
            Sel_ += "LEFT JOIN TR_BankAccount BA_4 ON CB_4.TR_BankAccount_ID = BA_4.RowID" & vbNewLine
            Sel_ += "LEFT JOIN TR_Fix_ChequeType FCT_4 ON CPD_4.TR_Fix_ChequeType_ID = FCT_4.RowID" & vbNewLine
            Sel_ += "" & vbNewLine
            Sel_ += "LEFT JOIN TR_SafteD SD_5 ON A.RecordRowID = SD_5.RowID AND A.TR_Fix_RecPayDType_ID = 5" & vbNewLine
            Sel_ += "LEFT JOIN TR_SafteH SH_5 ON SD_5.TR_SafteH_ID = SH_5.RowID" & vbNewLine
            Sel_ += "LEFT JOIN TR_Fix_SafteType FST_5 ON SH_5.TR_Fix_SafteType_ID = FST_5.RowID" & vbNewLine
            Sel_ += "" & vbNewLine
            Sel_ += "LEFT JOIN TR_ChequeRecD CRD_6 ON A.RecordRowID = CRD_6.RowID AND A.TR_Fix_RecPayDType_ID = 6" & vbNewLine
            Sel_ += "LEFT JOIN TR_ChequeRecH CRH_6 ON CRD_6.TR_ChequeRecH_ID = CRH_6.RowID" & vbNewLine
            Sel_ += "LEFT JOIN TR_Fix_ChequeType FCT_6 ON CRD_6.TR_Fix_ChequeType_ID = FCT_6.RowID" & vbNewLine

            ' Limits the inner query to the given header. The @TR_RecPayH_ID placeholder is bound
            ' below.
            Sel_ += "WHERE (A.TR_RecPayH_ID= @TR_RecPayH_ID)" & vbNewLine
            Sel_ += "" & vbNewLine

            Dim SelectStr_ As String = ""
            ' READ UNCOMMITTED lets this read rows that other open transactions have not yet
            ' committed, and it takes no shared locks while reading.
            SelectStr_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            SelectStr_ += "SELECT * FROM " & vbNewLine
            ' Wrapping the query as derived table Q lets Where_ filter on computed aliases such as
            ' ItemDesc, ItemTot and TR_Fix_RecPayDType_ID_N, which the inner WHERE could not
            ' reference.
            SelectStr_ += "(" & Sel_ & ")Q" & vbNewLine
            ' The always-true condition lets Where_ be empty or begin with AND. For example, " AND
            ' ItemTot > 0" becomes WHERE (1=1) AND ItemTot > 0.
            SelectStr_ += "WHERE (1=1) " & vbNewLine
            ' Where_ is inserted as raw SQL text, so it must be valid against Q's columns and may
            ' use the two bound parameters.
            SelectStr_ += "" & Where_ & "" & vbNewLine
            SelectStr_ += "" & vbNewLine

            Connection_.Open()
            Comm_.Connection = Connection_
            Comm_.CommandType = CommandType.Text
            Comm_.CommandText = SelectStr_
            With Comm_
                ' The inner query does not use @GN_Company_ID. It is bound so that Where_ can
                ' refer to it.
                .Parameters.AddWithValue("@GN_Company_ID", ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@TR_RecPayH_ID", TR_RecPayH_ID_)
            End With
            Da_.SelectCommand = Comm_
            Da_.Fill(Ds_)
        Catch ex As SqlClient.SqlException
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_All"
            End With
            Throw
        Catch ex As Exception
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_All"
            End With
            Throw
        Finally
            Comm_.Dispose()
            Da_.Dispose()
            If Connection_.State = ConnectionState.Open Then Connection_.Close()
        End Try
        ' Returns the first table. When the header has no detail rows, this is an empty table
        ' carrying the computed columns.
        Return Ds_.Tables(0)
    End Function

    ''' <summary>
    ''' Follows the same wrapper, parameter and rethrow pattern as Select_All, binding the type enum
    ''' for use by the statement and by Where_.
    ''' </summary>
    Public Function Select_For_AutoDoc(ByVal TR_Fix_RecPayType_ID_ As ERP_Common.Enums.TR_Fix_RecPayType, ByVal Where_ As String) As DataTable
        Dim Ds_ As New DataSet
        Dim Da_ As New SqlDataAdapter
        Dim Connection_ As New SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim Comm_ As New SqlClient.SqlCommand
        Try
            Dim Sel_ As String = ""
            Sel_ += "" & vbNewLine
            Dim SelectStr_ As String = ""
            SelectStr_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            SelectStr_ += "SELECT * FROM " & vbNewLine
            SelectStr_ += "(" & Sel_ & ")Q" & vbNewLine
            SelectStr_ += "WHERE (1=1) " & vbNewLine
            SelectStr_ += "" & Where_ & "" & vbNewLine
            SelectStr_ += "" & vbNewLine

            Connection_.Open()
            Comm_.Connection = Connection_
            Comm_.CommandType = CommandType.Text
            Comm_.CommandText = SelectStr_
            With Comm_
                ' The enum goes in as a parameter value, so the SQL compares against its
                ' underlying number.
                .Parameters.AddWithValue("@GN_Company_ID", ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@TR_Fix_RecPayType_ID", TR_Fix_RecPayType_ID_)
            End With
            Da_.SelectCommand = Comm_
            Da_.Fill(Ds_)
        Catch ex As SqlClient.SqlException
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_For_AutoDoc"
            End With
            Throw
        Catch ex As Exception
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_For_AutoDoc"
            End With
            ' As with the other select methods, the error is recorded and then rethrown.
            Throw
        Finally
            Comm_.Dispose()
            Da_.Dispose()
            If Connection_.State = ConnectionState.Open Then Connection_.Close()
        End Try
        Return Ds_.Tables(0)
    End Function

    ''' <summary>
    ''' Counts the detail rows of one header on a separate connection. It returns -1 on any failure,
    ''' so the caller can tell an error from a header that has no rows.
    ''' </summary>
    Public Function Get_Count_RowID(ByVal TR_RecPayH_ID_ As Int64) As Int64
        ' Stays -1 when an exception is caught. COUNT returns 0 for a header without rows, so 0 is
        ' a valid result.
        Get_Count_RowID = -1
        Dim Connection_ As New SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim Comm_ As New SqlClient.SqlCommand
        Try
            Dim Sel_ As String = ""
            Sel_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            Sel_ += "SELECT COUNT(A.RowID) " & vbNewLine
            Sel_ += "FROM TR_RecPayD A" & vbNewLine
            Sel_ += "WHERE (A.TR_RecPayH_ID = @TR_RecPayH_ID)" & vbNewLine
            Sel_ += "" & vbNewLine
            Connection_.Open()
            With Comm_
                .Connection = Connection_
                .CommandType = CommandType.Text
                .CommandText = Sel_
                .Parameters.AddWithValue("@TR_RecPayH_ID", TR_RecPayH_ID_)
            End With
            ' ExecuteScalar returns the single count value. It is passed to the numeric helper
            ' with -1 as the fallback.
            Get_Count_RowID = CType(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(Comm_.ExecuteScalar(), -1), Int64)
        Catch ex As SqlException
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_Count_RowID"
            End With
        Catch ex As Exception
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Get_Count_RowID"
            End With
        Finally
            ' The command is released by dropping its reference rather than through Dispose, and
            ' the connection is closed if it was opened.
            Comm_ = Nothing
            If Connection_.State = ConnectionState.Open Then Connection_.Close()
        End Try
    End Function

    ''' <summary>
    ''' Reads one row's type ID on a separate connection and returns it as Int32. Both a missing row
    ''' and a failure give 0, and only a failure also fills Err_.
    ''' </summary>
    Public Function Get_TR_Fix_RecPayDType_ID(ByVal RowID_ As Int64) As Int32
        ' Remains 0 if the query throws or the lookup does not succeed, which is what the caller
        ' receives in those cases.
        Dim Result_ As Int64 = 0
        Dim Connection_ As New SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim Comm_ As New SqlClient.SqlCommand
        Try
            Dim Sel_ As String = ""
            Sel_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            Sel_ += "SELECT A.TR_Fix_RecPayDType_ID " & vbNewLine
            Sel_ += "FROM TR_RecPayD A" & vbNewLine
            Sel_ += "WHERE (A.RowID = @RowID)" & vbNewLine
            Sel_ += "" & vbNewLine
            Connection_.Open()
            With Comm_
                .Connection = Connection_
                .CommandType = CommandType.Text
                .CommandText = Sel_
                .Parameters.AddWithValue("@RowID", RowID_)
            End With
            ' 0 is passed as the fallback. For example, if row 57 holds type 22, the scalar is 22
            ' and so is the result.
            Result_ = CType(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(Comm_.ExecuteScalar(), 0), Int64)
        Catch ex As SqlException
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_TR_Fix_RecPayDType_ID"
            End With
        Catch ex As Exception
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Get_TR_Fix_RecPayDType_ID"
            End With
        Finally
            Comm_ = Nothing
            If Connection_.State = ConnectionState.Open Then Connection_.Close()
        End Try
        ' The value is narrowed from Int64 to Int32 with CInt. Type IDs seen in Select_All, such
        ' as 1 to 31, fit easily.
        Return CInt(Result_)
    End Function

End Class
End Namespace
