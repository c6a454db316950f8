Imports WelmeviaLibrary.WelmeviaSQL
Imports WelmeviaLibrary.WelmeviaValidation
Imports ERP_Common
Imports System.Data.SqlClient

Namespace Treasury
''' <summary>
''' Reads and writes rows of the TR_ChequePayH table through ADO.NET, filing inserts and filtering
''' queries under the current company and stamping writes with the current user and an update or
''' insert date and time. The insert, update and delete methods run on the Connection and
''' Transaction the caller supplies. They catch every exception into PublicVariables.Err_ and return
''' True only when at least one row was affected. The query methods each open and close their own
''' connection from PublicVariables.CnString, so they never read through the caller's transaction,
''' and most of them rethrow after filling PublicVariables.Err_. CanEdit and CanDelete combine those
''' reads with TR_ChequePayD and the accounting classes to decide whether a row may still be
''' changed, leaving the reason in PublicVariables.Err_.ErrDesc.
''' </summary>
Public Class TR_ChequePayH


    '/-------------------------------------------------------------------------------------------
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Treasury.TR_ChequePayH."
    '/-------------------------------------------------------------------------------------------
    Public Const TableName_ As String = "TR_ChequePayH"

    ''' <summary>
    ''' Column-name constants; the write methods pair them by position with value arrays, and
    ''' Get_BN_AccountTransaction_ID reads a DataRow column through one of them.
    ''' </summary>
    Public Const RowID As String = "RowID"
    Public Const GN_Company_ID As String = "GN_Company_ID"
    Public Const TR_ChequeBookPage_ID As String = "TR_ChequeBookPage_ID"
    Public Const TR_Fix_ChequePayAction_ID As String = "TR_Fix_ChequePayAction_ID"
    Public Const TR_Coffer_ID As String = "TR_Coffer_ID"
    Public Const GN_Person_ID As String = "GN_Person_ID"
    Public Const TR_Fix_ChequeType_ID As String = "TR_Fix_ChequeType_ID"
    Public Const TR_GuarantyType_ID As String = "TR_GuarantyType_ID"
    Public Const TR_GuarantyTypeObverse_ID As String = "TR_GuarantyTypeObverse_ID"
    Public Const Tot As String = "Tot"
    Public Const FDate1 As String = "FDate1"
    Public Const FDate2 As String = "FDate2"
    Public Const Babat As String = "Babat"
    Public Const IsTodayCheque As String = "IsTodayCheque"
    Public Const BN_AccountTransaction_ID As String = "BN_AccountTransaction_ID"
    Public Const RowDesc As String = "RowDesc"

    ''' <summary>
    ''' Audit columns set inside the write methods from the session and the current date and time,
    ''' never from method arguments; none of the methods here writes InsertServerDateTime.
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
    Public Const UniqueIdentifierValue As String = "UniqueIdentifierValue"

    '/-------------------------------------------------------------------------------------------

    Private Transaction_ As SqlTransaction
    ''' <summary>
    ''' Used only by Insert_, the Update_ overloads, Update_TR_Fix_ChequeType_ID and Delete_; every
    ''' query method ignores both fields.
    ''' </summary>
    Private Connection_ As SqlConnection

    ''' <summary>
    ''' The transaction must belong to Connection; ADO.NET rejects a command whose connection has a
    ''' pending local transaction while the command's Transaction is Nothing, and that error
    ''' surfaces here as a False result with details in Err_.
    ''' </summary>
    Public Property Transaction() As SqlTransaction
        Set(ByVal _SqlTransaction As SqlTransaction)
            Transaction_ = _SqlTransaction
        End Set
        Get
            Return Transaction_
        End Get
    End Property
    Public Property Connection() As SqlConnection
        Set(ByVal _Connection As SqlConnection)
            Connection_ = _Connection
        End Set
        Get
            Return Connection_
        End Get
    End Property

    ''' <summary>
    ''' Use this constructor when the writes must join a transaction the caller has already opened
    ''' on that connection.
    ''' </summary>
    Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub
    ''' <summary>
    ''' Leaves Connection and Transaction as Nothing, which is enough for the query and Can methods;
    ''' a write made before Connection is set fails inside its Try and returns False.
    ''' </summary>
    Public Sub New()
    End Sub

    '/-------------------------------------------------------------------------------------------
    Public Function Insert_(ByVal TR_Fix_ChequeType_ID_ As Int32 _
                            , ByVal TR_GuarantyType_ID_ As Object _
                            , ByVal TR_GuarantyTypeObverse_ID_ As Object _
                            , ByVal TR_ChequeBookPage_ID_ As Int64 _
                            , ByVal TR_Fix_ChequePayAction_ID_ As Enums.TR_Fix_ChequePayAction _
                            , ByVal TR_Coffer_ID_ As Object _
                            , ByVal GN_Person_ID_ As Object _
                            , ByVal RowDesc_ As String _
                            , ByVal Tot_ As Decimal _
                            , ByVal FDate1_ As String _
                            , ByVal FDate2_ As String _
                            , ByVal Babat_ As String _
                            , ByVal IsTodayCheque_ As Boolean _
                            , ByVal BN_AccountTransaction_ID_ As Object _
                            , ByVal UniqueIdentifierValue_ As String _
                            ) As Boolean
        ' Adds one cheque row and returns True when the INSERT affects a row; any failure returns
        ' False with the details in PublicVariables.Err_ instead of throwing.
        Insert_ = False

        '/--------------------------------
        Dim SqlCmd As New SqlClient.SqlCommand
        Try
            '/--------------------------------
            If TR_GuarantyType_ID_ = -1 Then TR_GuarantyType_ID_ = DBNull.Value
            ' The optional keys arrive as Object so a -1 sentinel can be swapped for DBNull.Value
            ' and stored as NULL; the typed arguments such as TR_ChequeBookPage_ID_ have no such
            ' escape and are written as given.
            If TR_GuarantyTypeObverse_ID_ = -1 Then TR_GuarantyTypeObverse_ID_ = DBNull.Value
            If BN_AccountTransaction_ID_ = -1 Then BN_AccountTransaction_ID_ = DBNull.Value
            '/--------------------------------
            If TR_Coffer_ID_ = -1 Then TR_Coffer_ID_ = DBNull.Value
            If GN_Person_ID_ = -1 Then GN_Person_ID_ = DBNull.Value

            '/--------------------------------
            Dim GN_Company_ID_ As Int32 = PublicVariables.CurrentCompanyInfo_.RowID
            Dim CurrentUser_ As Int32 = PublicVariables.CurrentUserInfo_.RowID
            ' Insert date and time are computed in this process by WelmeviaLibrary, not by the
            ' database server.
            Dim FDateInsert_ As String = WelmeviaLibrary.FarsiDate.strFarsiDate
            Dim FTimeInsert_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()

            ' Fields_ and Values_ are matched by index: Fields_(2) TR_Coffer_ID takes Values_(2)
            ' TR_Coffer_ID_, and so on through index 18, FTimeInsert; adding or moving a column
            ' means editing both arrays at the same position.
            Dim Fields_ As Object() = {GN_Company_ID _
                    , TR_ChequeBookPage_ID _
                    , TR_Coffer_ID _
                    , Tot _
                    , IsTodayCheque _
                    , TR_Fix_ChequeType_ID _
                    , TR_GuarantyType_ID _
                    , TR_GuarantyTypeObverse_ID _
                    , FDate1, FDate2, Babat _
                    , GN_Person_ID _
                    , BN_AccountTransaction_ID _
                    , TR_Fix_ChequePayAction_ID _
                    , RowDesc _
                    , UniqueIdentifierValue _
                    , InsertedBy, FDateInsert, FTimeInsert}

            ' Same order as Fields_: the session company first, then the arguments, then user,
            ' date and time.
            Dim Values_ As Object() = {GN_Company_ID_ _
                    , TR_ChequeBookPage_ID_ _
                    , TR_Coffer_ID_ _
                    , Tot_ _
                    , IsTodayCheque_ _
                    , TR_Fix_ChequeType_ID_ _
                    , TR_GuarantyType_ID_ _
                    , TR_GuarantyTypeObverse_ID_ _
                    , FDate1_, FDate2_, Babat_ _
                    , GN_Person_ID_ _
                    , BN_AccountTransaction_ID_ _
                    , TR_Fix_ChequePayAction_ID_ _
                    , RowDesc_ _
                    , UniqueIdentifierValue_ _
                    , CurrentUser_, FDateInsert_, FTimeInsert_}

            ' The builder returns a new command that replaces the one created above, so Connection
            ' and Transaction are attached to the returned object afterwards.
            SqlCmd = SQL_Builder.Build_Insert_Command(TableName_, Fields_, Values_)

            '/--------------------------------
            SqlCmd.Connection = Connection_
            ' The result turns True only when ExecuteNonQuery reports at least one affected row;
            ' an exception anywhere above leaves it False.
            SqlCmd.Transaction = Transaction_
            '--------------
            If SqlCmd.ExecuteNonQuery() > 0 Then Insert_ = True

        Catch SqlExp As SqlException
            ' Errors are recorded, not rethrown: ErrNumber joins the VB Err number and
            ' SqlException.ErrorCode with a slash, so a caller has to inspect PublicVariables.Err_
            ' after a False result.
            With PublicVariables.Err_
                .ErrDesc = SqlExp.Message
                .ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
                .ErrRutine = ClassFullName_ & "Insert_"
            End With
        Catch Exp As Exception
            ' Any other exception, such as one raised because Connection was never set, is reduced
            ' to the VB Err description and number.
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Insert_"
            End With
        Finally
            ' Disposes whichever command SqlCmd holds when the Try ends, which is the built one
            ' once the builder has returned.
            SqlCmd.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Overwrites every business column of the row with RowID_ except GN_Company_ID,
    ''' BN_AccountTransaction_ID and UniqueIdentifierValue, which keep their inserted values; -1 in
    ''' an Object argument again stores NULL.
    ''' </summary>
    Public Function Update_(ByVal RowID_ As Int64 _
                            , ByVal TR_Fix_ChequeType_ID_ As Integer _
                            , ByVal TR_GuarantyType_ID_ As Object _
                            , ByVal TR_GuarantyTypeObverse_ID_ As Object _
                            , ByVal TR_ChequeBookPage_ID_ As Int64 _
                            , ByVal TR_Fix_ChequePayAction_ID_ As Enums.TR_Fix_ChequePayAction _
                            , ByVal TR_Coffer_ID_ As Object _
                            , ByVal GN_Person_ID_ As Object _
                            , ByVal RowDesc_ As String _
                            , ByVal Tot_ As Decimal _
                            , ByVal FDate1_ As String _
                            , ByVal FDate2_ As String _
                            , ByVal Babat_ As String _
                            , ByVal IsTodayCheque_ As Boolean _
                            ) As Boolean
        ' Returns False both when an exception occurs and when no row has RowID_, since the UPDATE
        ' then affects zero rows without raising anything.
        Update_ = False

        '/--------------------------------
        Dim SqlCmd As New SqlClient.SqlCommand
        Try
            '/--------------------------------
            If TR_GuarantyType_ID_ = -1 Then TR_GuarantyType_ID_ = DBNull.Value
            If TR_GuarantyTypeObverse_ID_ = -1 Then TR_GuarantyTypeObverse_ID_ = DBNull.Value
            '/--------------------------------
            If TR_Coffer_ID_ = -1 Then TR_Coffer_ID_ = DBNull.Value
            If GN_Person_ID_ = -1 Then GN_Person_ID_ = DBNull.Value

            '/--------------------------------
            Dim CurrentUser_ As Int32 = PublicVariables.CurrentUserInfo_.RowID
            ' Update date and time are computed in this process like those in Insert_, while
            ' UpdateServerDateTime below asks for the server's GETDATE().
            Dim FDateUpdate_ As String = WelmeviaLibrary.FarsiDate.strFarsiDate
            Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()
            ' These two values carry the <<Sql_Keyword>> marker followed by SQL text, GETDATE()
            ' and (RowUpdateVersion + 1), rather than a data value, unlike every other entry in
            ' Values_.
            Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
            Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "


            ' Eighteen field names pair by position with eighteen values, both arrays ending with
            ' the five audit entries.
            Dim Fields_ As Object() = {TR_ChequeBookPage_ID _
                    , TR_Coffer_ID _
                    , TR_Fix_ChequePayAction_ID _
                    , TR_Fix_ChequeType_ID _
                    , TR_GuarantyType_ID _
                    , TR_GuarantyTypeObverse_ID _
                    , Tot _
                    , IsTodayCheque _
                    , FDate1, FDate2, Babat _
                    , GN_Person_ID _
                    , RowDesc _
                    , UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime, RowUpdateVersion}

            Dim Values_ As Object() = {TR_ChequeBookPage_ID_ _
                    , TR_Coffer_ID_ _
                    , TR_Fix_ChequePayAction_ID_ _
                    , TR_Fix_ChequeType_ID_ _
                    , TR_GuarantyType_ID_ _
                    , TR_GuarantyTypeObverse_ID_ _
                    , Tot_ _
                    , IsTodayCheque_ _
                    , FDate1_, FDate2_, Babat_ _
                    , GN_Person_ID_ _
                    , RowDesc_ _
                    , CurrentUser_, FDateUpdate_, FTimeUpdate_, UpdateServerDateTime_, RowUpdateVersion_}

            '/--------------------------------
            SqlCmd = SQL_Builder.Build_Update_Command(TableName_, Fields_, Values_, "(RowID = @RowID)")

            '/--------------------------------
            SqlCmd.Connection = Connection_
            ' The WHERE text given to the builder names @RowID, and the parameter is added after
            ' the build and before ExecuteNonQuery; the row is matched on RowID alone, with no
            ' company condition.
            SqlCmd.Transaction = Transaction_
            '/--------------------------------
            SqlCmd.Parameters.AddWithValue("@RowID", RowID_)

            '--------------
            If SqlCmd.ExecuteNonQuery() > 0 Then Update_ = True

        Catch SqlExp As SqlException
            With PublicVariables.Err_
                .ErrDesc = SqlExp.Message
                .ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
                .ErrRutine = ClassFullName_ & "Update_"
            End With
        Catch Exp As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Update_"
            End With
        Finally
            SqlCmd.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Changes only TR_Fix_ChequePayAction_ID and the audit columns of the row with RowID_, leaving
    ''' amounts, dates, type and parties as they are.
    ''' </summary>
    Public Function Update_(ByVal RowID_ As Int64 _
                            , ByVal TR_Fix_ChequePayAction_ID_ As Enums.TR_Fix_ChequePayAction _
                            ) As Boolean
        ' Same result rule as the longer overload: False on an exception or when RowID_ matches no
        ' row.
        Update_ = False

        '/--------------------------------
        Dim SqlCmd As New SqlClient.SqlCommand
        Try

            '/--------------------------------
            Dim CurrentUser_ As Int32 = PublicVariables.CurrentUserInfo_.RowID
            Dim FDateUpdate_ As String = WelmeviaLibrary.FarsiDate.strFarsiDate
            Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()
            Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
            Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "


            ' Six field names pair with six values; the last two values are the <<Sql_Keyword>>
            ' SQL text.
            Dim Fields_ As Object() = {TR_Fix_ChequePayAction_ID _
                    , UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime, RowUpdateVersion}

            Dim Values_ As Object() = {TR_Fix_ChequePayAction_ID_ _
                    , CurrentUser_, FDateUpdate_, FTimeUpdate_, UpdateServerDateTime_, RowUpdateVersion_}

            '/--------------------------------
            SqlCmd = SQL_Builder.Build_Update_Command(TableName_, Fields_, Values_, "(RowID = @RowID)")

            '/--------------------------------
            SqlCmd.Connection = Connection_
            SqlCmd.Transaction = Transaction_
            '/--------------------------------
            SqlCmd.Parameters.AddWithValue("@RowID", RowID_)

            '--------------
            If SqlCmd.ExecuteNonQuery() > 0 Then Update_ = True

        Catch SqlExp As SqlException
            With PublicVariables.Err_
                .ErrDesc = SqlExp.Message
                .ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
                .ErrRutine = ClassFullName_ & "Update_"
            End With
        Catch Exp As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Update_"
            End With
        Finally
            SqlCmd.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Rewrites the cheque type together with both guaranty types, FDate2, Tot and GN_Person_ID; -1
    ''' in the Object arguments stores NULL, and TR_Coffer_ID, FDate1 and the other columns keep
    ''' their values.
    ''' </summary>
    Public Function Update_TR_Fix_ChequeType_ID(ByVal RowID_ As Int64 _
                                                , ByVal TR_Fix_ChequeType_ID_ As Enums.TR_Fix_ChequeType _
                                                , ByVal TR_GuarantyType_ID_ As Object _
                                                , ByVal TR_GuarantyTypeObverse_ID_ As Object _
                                                , ByVal FDate2_ As String _
                                                , ByVal Tot_ As Decimal _
                                                , ByVal GN_Person_ID_ As Object _
                                                ) As Boolean
        ' False on an exception or when no row has RowID_.
        Update_TR_Fix_ChequeType_ID = False

        '/--------------------------------
        Dim SqlCmd As New SqlClient.SqlCommand
        Try
            '/--------------------------------
            If TR_GuarantyType_ID_ = -1 Then TR_GuarantyType_ID_ = DBNull.Value
            If TR_GuarantyTypeObverse_ID_ = -1 Then TR_GuarantyTypeObverse_ID_ = DBNull.Value
            '/--------------------------------
            If GN_Person_ID_ = -1 Then GN_Person_ID_ = DBNull.Value

            '/--------------------------------
            Dim CurrentUser_ As Int32 = PublicVariables.CurrentUserInfo_.RowID
            ' Same local date and time plus the two server-side SQL values used by the Update_
            ' overloads.
            Dim FDateUpdate_ As String = WelmeviaLibrary.FarsiDate.strFarsiDate
            Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()
            Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
            Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "


            Dim Fields_ As Object() = {TR_Fix_ChequeType_ID _
                    , TR_GuarantyType_ID _
                    , TR_GuarantyTypeObverse_ID _
                    , FDate2 _
                    , Tot _
                    , GN_Person_ID _
                    , UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime, RowUpdateVersion}

            ' Eleven names pair with eleven values by position, the last five being the audit
            ' entries.
            Dim Values_ As Object() = {TR_Fix_ChequeType_ID_ _
                    , TR_GuarantyType_ID_ _
                    , TR_GuarantyTypeObverse_ID_ _
                    , FDate2_ _
                    , Tot_ _
                    , GN_Person_ID_ _
                    , CurrentUser_, FDateUpdate_, FTimeUpdate_, UpdateServerDateTime_, RowUpdateVersion_}

            '/--------------------------------
            SqlCmd = SQL_Builder.Build_Update_Command(TableName_, Fields_, Values_, "(RowID = @RowID)")

            '/--------------------------------
            SqlCmd.Connection = Connection_
            SqlCmd.Transaction = Transaction_
            '/--------------------------------
            SqlCmd.Parameters.AddWithValue("@RowID", RowID_)

            '--------------
            If SqlCmd.ExecuteNonQuery() > 0 Then Update_TR_Fix_ChequeType_ID = True

        Catch SqlExp As SqlException
            With PublicVariables.Err_
                .ErrDesc = SqlExp.Message
                .ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
                .ErrRutine = ClassFullName_ & "Update_"
            End With
        Catch Exp As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Update_"
            End With
        Finally
            SqlCmd.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Deletes by RowID; CanDelete is not called here, so its checks apply only when a caller runs
    ''' it before Delete_.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Int64) As Boolean
        ' True only when a row was removed; a RowID_ that matches nothing gives False without an
        ' exception.
        Delete_ = False

        '/--------------------------------
        Dim SqlCmd As New SqlClient.SqlCommand
        Try
            '/--------------------------------
            Dim Fields_ As Object() = {RowID}
            ' One field and one value: the delete is keyed on RowID alone, without GN_Company_ID.
            Dim Values_ As Object() = {RowID_}

            SqlCmd = SQL_Builder.Build_Delete_Command(TableName_, Fields_, Values_)

            '/--------------------------------
            SqlCmd.Connection = Connection_
            SqlCmd.Transaction = Transaction_
            '--------------
            If SqlCmd.ExecuteNonQuery() > 0 Then Delete_ = True

        Catch SqlExp As SqlException
            With PublicVariables.Err_
                .ErrDesc = SqlExp.Message
                .ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
                .ErrRutine = ClassFullName_ & "Delete_"
            End With
        Catch Exp As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Delete_"
            End With
        Finally
            SqlCmd.Dispose()
        End Try
    End Function
    '/-------------------------------------------------------------------------------------------
    Public Function Select_By_RowID(ByVal RowID_ As Int64) As DataTable
        ' Returns every column of the row with RowID_, using a fresh connection from
        ' PublicVariables.CnString rather than Connection_, so changes still uncommitted in
        ' Transaction_ are not read through that transaction.
        Dim DS_ As New DataSet
        Dim DA_ As New SqlClient.SqlDataAdapter
        Dim SqlCnn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim SqlCmd As New SqlClient.SqlCommand
        Try
            SqlCnn.Open()
            SqlCmd = SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
            SqlCmd.Connection = SqlCnn
            SqlCmd.Parameters.AddWithValue("@RowID", RowID_)
            DA_.SelectCommand = SqlCmd
            ' Fill creates the result table even when no row matches, so an unknown RowID_ yields
            ' a table with zero rows, which CanEdit, CanDelete and Get_BN_AccountTransaction_ID
            ' test for.
            DA_.Fill(DS_)

        Catch SqlExp As SqlException
            With PublicVariables.Err_
                .ErrDesc = SqlExp.Message
                .ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
            ' Unlike the write methods, the error is rethrown after Err_ is filled, so the final
            ' Return runs only after a successful Fill.
            Throw
        Catch Exp As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
            Throw
        Finally
            SqlCmd.Dispose()
            DA_.Dispose()
            ' Closes the connection whether Fill succeeded or not; the state check covers an Open
            ' that itself failed.
            If SqlCnn.State = ConnectionState.Open Then SqlCnn.Close()
        End Try
        Return DS_.Tables(0)
    End Function
    ''' <summary>
    ''' Lists the current company's cheques of one type whose date column named by FDate_FieldName_
    ''' falls between FDate1_ and FDate2_, with names of the linked person, coffer, bank account,
    ''' status, type, guaranty types and users joined in; Where_ is applied last to that joined
    ''' result.
    ''' </summary>
    Public Function Select_All(ByVal TR_Fix_ChequeType_ID_ As Enums.TR_Fix_ChequeType _
                               , ByVal TR_BankAccount_ID_ As Int64 _
                               , ByVal TR_Fix_ChequePayAction_IDs_ As String _
                               , ByVal FDate_FieldName_ As String _
                               , ByVal FDate1_ As String _
                               , ByVal FDate2_ As String _
                               , ByVal Where_ As String _
                               ) As DataTable
        Dim DS_ As New DataSet
        Dim DA_ As New SqlClient.SqlDataAdapter
        Dim SqlCnn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim SqlCmd As New SqlClient.SqlCommand
        Try
            '/------------------------------------------------------------------
            Dim strSql_ As String = ""
            ' A.* is followed by display columns whose aliases, _C for RowCode and _N for RowName,
            ' are the names a caller's Where_ can refer to.
            strSql_ &= "SELECT A.*" & vbNewLine
            strSql_ &= ",P.RowCode AS GN_Person_ID_C" & vbNewLine
            strSql_ &= ",P.RowName AS GN_Person_ID_N" & vbNewLine
            strSql_ &= ",C.RowName AS TR_Coffer_ID_N" & vbNewLine
            strSql_ &= ",CBP.Serial" & vbNewLine
            strSql_ &= ",BA.RowCode AS TR_BankAccount_ID_C" & vbNewLine
            strSql_ &= ",BA.RowName AS TR_BankAccount_ID_N" & vbNewLine
            strSql_ &= ",FCPA.StatusName " & vbNewLine
            strSql_ &= ",FCT.RowName AS TR_Fix_ChequeType_ID_N " & vbNewLine
            strSql_ &= ",FGT.RowName AS TR_GuarantyType_ID_N " & vbNewLine
            strSql_ &= ",FGTO.RowName AS TR_GuarantyTypeObverse_ID_N " & vbNewLine
            strSql_ &= vbNewLine
            '=========
            strSql_ &= ",U1.RowName AS InsertedBy_N" & vbNewLine
            strSql_ &= ",U2.RowName AS UpdatedBy_N" & vbNewLine
            '=========
            strSql_ &= "FROM TR_ChequePayH A " & vbNewLine
            strSql_ &= "LEFT JOIN GN_Person P ON A.GN_Person_ID = P.RowID" & vbNewLine
            strSql_ &= "LEFT JOIN TR_Coffer C ON A.TR_Coffer_ID = C.RowID" & vbNewLine
            strSql_ &= "LEFT JOIN TR_ChequeBookPage CBP ON A.TR_ChequeBookPage_ID = CBP.RowID" & vbNewLine
            ' The bank account is reached through the page's cheque book; with LEFT JOINs, a page
            ' without a book gives NULL account columns instead of dropping the cheque.
            strSql_ &= "LEFT JOIN TR_ChequeBook CB ON CBP.TR_ChequeBook_ID = CB.RowID" & vbNewLine
            strSql_ &= "LEFT JOIN TR_BankAccount BA ON CB.TR_BankAccount_ID = BA.RowID" & vbNewLine
            strSql_ &= "LEFT JOIN TR_Fix_ChequePayAction FCPA ON A.TR_Fix_ChequePayAction_ID = FCPA.RowID" & vbNewLine
            strSql_ &= "LEFT JOIN TR_Fix_ChequeType FCT ON A.TR_Fix_ChequeType_ID = FCT.RowID" & vbNewLine
            strSql_ &= "LEFT JOIN TR_GuarantyType FGT ON A.TR_GuarantyType_ID = FGT.RowID" & vbNewLine
            strSql_ &= "LEFT JOIN TR_GuarantyTypeObverse FGTO ON A.TR_GuarantyTypeObverse_ID = FGTO.RowID" & vbNewLine
            '=========
            strSql_ &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbNewLine
            strSql_ &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbNewLine
            '=========
            strSql_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            strSql_ &= "AND (A.TR_Fix_ChequeType_ID = @TR_Fix_ChequeType_ID)" & vbNewLine
            ' FDate_FieldName_ is spliced into the text as a column of A, so it must be an exact
            ' column name such as FDate1 or FDate2; BETWEEN includes both bounds.
            strSql_ &= "AND (A." & FDate_FieldName_ & " BETWEEN @FDate1 AND @FDate2)" & vbNewLine
            If TR_Fix_ChequePayAction_IDs_.Trim.Length > 0 Then
                ' The ID list is placed inside IN( ) as text: "2,5" gives
                ' A.TR_Fix_ChequePayAction_ID IN(2,5), while a blank or all-space list skips the
                ' condition and keeps every action.
                strSql_ &= "AND (A.TR_Fix_ChequePayAction_ID IN(" & TR_Fix_ChequePayAction_IDs_ & ") )" & vbNewLine
            End If
            '/';;;;;;;;;;;;;;;;;;;;;;;;
            If TR_BankAccount_ID_ > -1 Then
                ' A TR_BankAccount_ID_ of -1 or less leaves accounts unfiltered; once this
                ' condition is added, cheques with no cheque book drop out, because the test is on
                ' the left-joined CB.
                strSql_ &= "AND (CB.TR_BankAccount_ID = @TR_BankAccount_ID)" & vbNewLine
            End If
            '/;;;;;;;;;;;;;;;;;;;;;;;;;
            strSql_ &= vbNewLine

            Dim strSql_Where_ As String = ""
            ' The batch sets READ UNCOMMITTED for the session, then selects from the inner query
            ' wrapped as Q; the SET returns no result set, so Tables(0) after Fill holds the
            ' SELECT.
            strSql_Where_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            strSql_Where_ &= "SELECT * FROM " & vbNewLine
            strSql_Where_ &= "(" & strSql_ & ")Q" & vbNewLine
            ' WHERE (1=1) lets Where_ be appended as given: an empty string keeps every row, and a
            ' non-empty one has to start with AND or OR and use Q's column names, for example "AND
            ' Tot > 0".
            strSql_Where_ &= "WHERE (1=1) " & vbNewLine
            strSql_Where_ &= Where_ & vbNewLine
            strSql_Where_ &= vbNewLine
            '/------------------------------------------------------------------
            SqlCnn.Open()
            SqlCmd.Connection = SqlCnn
            SqlCmd.CommandType = CommandType.Text
            SqlCmd.CommandText = strSql_Where_
            With SqlCmd
                ' Company comes from the session, not from an argument, so one call never lists
                ' another company's cheques.
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                '/==========
                .Parameters.AddWithValue("@TR_BankAccount_ID", TR_BankAccount_ID_)
                ' @TR_BankAccount_ID is supplied on every call, even when the text above never
                ' refers to it.
                .Parameters.AddWithValue("@FDate1", FDate1_)
                .Parameters.AddWithValue("@FDate2", FDate2_)
                .Parameters.AddWithValue("@TR_Fix_ChequeType_ID", TR_Fix_ChequeType_ID_)
            End With
            '/------------------------------------------------------------------
            DA_.SelectCommand = SqlCmd
            DA_.Fill(DS_)

        Catch SqlExp As SqlException
            With PublicVariables.Err_
                .ErrDesc = SqlExp.Message
                .ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_All"
            End With
            Throw
        Catch Exp As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_All"
            End With
            Throw
        Finally
            SqlCmd.Dispose()
            DA_.Dispose()
            If SqlCnn.State = ConnectionState.Open Then SqlCnn.Close()
        End Try
        Return DS_.Tables(0)
    End Function
    ''' <summary>
    ''' Returns True when no other row of the current company uses TR_ChequeBookPage_ID_. Example:
    ''' rows 3 and 4 both on page 9; passing RowID_ 3 counts 1 and returns False, while a page used
    ''' only by row 3 counts 0 and returns True.
    ''' </summary>
    Public Function IsUnique_TR_ChequeBookPage_ID(ByVal TR_ChequeBookPage_ID_ As Int64 _
                                                  , ByVal RowID_ As Int64 _
                                                  ) As Boolean
        '/--------------------------------
        Dim SqlCnn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim SqlCmd As New SqlClient.SqlCommand
        ' Errors are recorded in Err_ but not rethrown; the function value then stays False, the
        ' same answer given for a page already in use.
        Try
            Dim strSql_ As String = ""
            strSql_ = ""
            ' READ UNCOMMITTED lets the count include rows written by other sessions' open
            ' transactions.
            strSql_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            strSql_ &= "SELECT COUNT(*) " & vbNewLine
            strSql_ &= "FROM TR_ChequePayH A" & vbNewLine
            strSql_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            strSql_ &= "AND (A.TR_ChequeBookPage_ID = @TR_ChequeBookPage_ID )" & vbNewLine
            ' Excluding RowID_ stops a row being edited from colliding with itself; a RowID_ that
            ' matches no row makes the count cover every row on the page.
            strSql_ &= "AND (A.RowID <> @RowID)" & vbNewLine
            strSql_ &= vbNewLine

            SqlCnn.Open()
            SqlCmd.Connection = SqlCnn
            SqlCmd.CommandType = CommandType.Text
            SqlCmd.CommandText = strSql_

            With SqlCmd

                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@TR_ChequeBookPage_ID", TR_ChequeBookPage_ID_)
                .Parameters.AddWithValue("@RowID", RowID_)

                ' The COUNT(*) scalar goes through Validating.GetNumericValue with a default of 0
                ' before the Int64 conversion; only a count of exactly 0 gives True.
                If Convert.ToInt64(Validating.GetNumericValue(SqlCmd.ExecuteScalar(), 0D)) = 0 Then
                    IsUnique_TR_ChequeBookPage_ID = True
                Else
                    IsUnique_TR_ChequeBookPage_ID = False
                End If

            End With

        Catch SqlExp As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = SqlExp.Message
                .ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
                .ErrRutine = ClassFullName_ & "IsUnique_TR_ChequeBookPage_ID"
            End With
        Catch Exp As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "IsUnique_TR_ChequeBookPage_ID"
            End With
        Finally
            ' SqlCmd is set to Nothing here rather than disposed; the connection is closed if it
            ' was opened.
            SqlCmd = Nothing
            If SqlCnn.State = ConnectionState.Open Then SqlCnn.Close()

        End Try
        Return IsUnique_TR_ChequeBookPage_ID
    End Function
    ''' <summary>
    ''' Returns the current company's cheques of one type, optionally limited to a list of pay
    ''' actions, with page serial, bank account, status and user names. Unlike Select_All, it has no
    ''' date range, bank-account filter or person, coffer, type and guaranty joins, and Where_ is
    ''' applied to the wrapped result.
    ''' </summary>
    Public Function Select_For_Operation(ByVal TR_Fix_ChequeType_ID_ As Enums.TR_Fix_ChequeType _
                                         , ByVal TR_Fix_ChequePayAction_IDs_ As String _
                                         , ByVal Where_ As String _
                                         ) As DataTable
        Dim DS_ As New DataSet
        Dim DA_ As New SqlClient.SqlDataAdapter
        Dim SqlCnn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim SqlCmd As New SqlClient.SqlCommand
        Try
            '/------------------------------------------------------------------
            Dim strSql_ As String = ""
            strSql_ &= "SELECT A.*" & vbNewLine
            strSql_ &= ",CBP.Serial" & vbNewLine
            strSql_ &= ",BA.RowCode AS TR_BankAccount_ID_C" & vbNewLine
            strSql_ &= ",BA.RowName AS TR_BankAccount_ID_N" & vbNewLine
            strSql_ &= ",FCPA.StatusName " & vbNewLine
            '/==================
            strSql_ &= ",U1.RowName AS InsertedBy_N" & vbNewLine
            strSql_ &= ",U2.RowName AS UpdatedBy_N" & vbNewLine
            '/==================
            strSql_ &= "FROM TR_ChequePayH A " & vbNewLine
            strSql_ &= "LEFT JOIN TR_ChequeBookPage CBP ON A.TR_ChequeBookPage_ID = CBP.RowID" & vbNewLine
            strSql_ &= "LEFT JOIN TR_ChequeBook CB ON CBP.TR_ChequeBook_ID = CB.RowID" & vbNewLine
            strSql_ &= "LEFT JOIN TR_BankAccount BA ON CB.TR_BankAccount_ID = BA.RowID" & vbNewLine
            strSql_ &= "LEFT JOIN TR_Fix_ChequePayAction FCPA ON A.TR_Fix_ChequePayAction_ID = FCPA.RowID" & vbNewLine
            '/==================
            strSql_ &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbNewLine
            strSql_ &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbNewLine
            '/==================
            strSql_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            strSql_ &= "AND (A.TR_Fix_ChequeType_ID = @TR_Fix_ChequeType_ID)" & vbNewLine
            '/;;;;;;;;;;;;;;;;;;;;;;;;
            If TR_Fix_ChequePayAction_IDs_.Trim.Length > 0 Then
                ' Same IN( ) splice as in Select_All; a blank list keeps every action.
                strSql_ &= "AND (A.TR_Fix_ChequePayAction_ID IN(" & TR_Fix_ChequePayAction_IDs_ & ") )" & vbNewLine
            End If
            '/;;;;;;;;;;;;;;;;;;;;;;;;
            strSql_ &= vbNewLine

            Dim strSql_Where_ As String = ""
            strSql_Where_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            strSql_Where_ &= "SELECT * FROM " & vbNewLine
            strSql_Where_ &= "(" & strSql_ & ")Q" & vbNewLine
            ' Where_ follows WHERE (1=1), so it is either empty or starts with AND or OR, and it
            ' can only name columns selected above, such as Serial or StatusName.
            strSql_Where_ &= "WHERE (1=1) " & vbNewLine
            strSql_Where_ &= Where_ & vbNewLine
            strSql_Where_ &= vbNewLine
            '/------------------------------------------------------------------
            SqlCnn.Open()
            SqlCmd.Connection = SqlCnn
            SqlCmd.CommandType = CommandType.Text
            SqlCmd.CommandText = strSql_Where_
            With SqlCmd
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@TR_Fix_ChequeType_ID", TR_Fix_ChequeType_ID_)
            End With
            '/------------------------------------------------------------------
            DA_.SelectCommand = SqlCmd
            DA_.Fill(DS_)

        Catch SqlExp As SqlException
            With PublicVariables.Err_
                .ErrDesc = SqlExp.Message
                .ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
                ' Errors from this method are recorded under the routine name Select_NotPassed.
                .ErrRutine = ClassFullName_ & "Select_NotPassed"
            End With
            Throw
        Catch Exp As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_NotPassed"
            End With
            Throw
        Finally
            SqlCmd.Dispose()
            DA_.Dispose()
            If SqlCnn.State = ConnectionState.Open Then SqlCnn.Close()
        End Try
        Return DS_.Tables(0)
    End Function
    ''' <summary>
    ''' Returns the current company's cheques that have no matching accounting document line, with
    ''' person, coffer, bank account, status and user names, and applies Where_ to the wrapped
    ''' result.
    ''' </summary>
    Public Function Select_For_AutoDoc(ByVal Where_ As String) As DataTable
        Dim DS_ As New DataSet
        Dim DA_ As New SqlClient.SqlDataAdapter
        Dim SqlCnn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim SqlCmd As New SqlClient.SqlCommand
        Try
            '/------------------------------------------------------------------
            Dim strSql_ As String = ""
            strSql_ &= "SELECT A.*" & vbNewLine
            strSql_ &= ",P.RowCode AS GN_Person_ID_C" & vbNewLine
            strSql_ &= ",P.RowName AS GN_Person_ID_N" & vbNewLine
            strSql_ &= ",C.RowName AS TR_Coffer_ID_N" & vbNewLine
            strSql_ &= ",CBP.Serial" & vbNewLine
            strSql_ &= ",BA.RowCode AS TR_BankAccount_ID_C" & vbNewLine
            strSql_ &= ",BA.RowName AS TR_BankAccount_ID_N" & vbNewLine
            strSql_ &= ",FCPA.StatusName " & vbNewLine
            ' A document line matches when its AutoDocID equals the cheque's RowID and both
            ' AC_Fix_AutoDoc_ID and AutoDoc_Recognition equal 1. The WHERE below keeps only
            ' cheques where the join found no line, so AC_DocH_ID, DocNo and the financial-year
            ' columns come from a join that matched nothing.
            strSql_ &= ",DD.AC_DocH_ID " & vbNewLine
            strSql_ &= ",DH.DocNo" & vbNewLine
            strSql_ &= ",FY.RowName AS AC_FinancialYear_ID_N" & vbNewLine
            strSql_ &= ",DH.AC_FinancialYear_ID" & vbNewLine
            '=========
            strSql_ &= ",U1.RowName AS InsertedBy_N" & vbNewLine
            strSql_ &= ",U2.RowName AS UpdatedBy_N" & vbNewLine
            '=========
            strSql_ &= "FROM TR_ChequePayH A " & vbNewLine
            strSql_ &= "LEFT JOIN GN_Person P ON A.GN_Person_ID = P.RowID" & vbNewLine
            strSql_ &= "LEFT JOIN TR_Coffer C ON A.TR_Coffer_ID = C.RowID" & vbNewLine
            strSql_ &= "LEFT JOIN TR_ChequeBookPage CBP ON A.TR_ChequeBookPage_ID = CBP.RowID" & vbNewLine
            strSql_ &= "LEFT JOIN TR_ChequeBook CB ON CBP.TR_ChequeBook_ID = CB.RowID" & vbNewLine
            strSql_ &= "LEFT JOIN TR_BankAccount BA ON CB.TR_BankAccount_ID = BA.RowID" & vbNewLine
            strSql_ &= "LEFT JOIN TR_Fix_ChequePayAction FCPA ON A.TR_Fix_ChequePayAction_ID = FCPA.RowID" & vbNewLine
            '=========
            strSql_ &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbNewLine
            strSql_ &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbNewLine
            '=========
            strSql_ &= "LEFT JOIN AC_DocD DD ON A.RowID = DD.AutoDocID AND DD.AC_Fix_AutoDoc_ID = 1 AND DD.AutoDoc_Recognition = 1" & vbNewLine
            strSql_ &= "LEFT JOIN AC_DocH DH ON DD.AC_DocH_ID = DH.RowID" & vbNewLine
            strSql_ &= "LEFT JOIN AC_FinancialYear FY ON DH.AC_FinancialYear_ID = FY.RowID" & vbNewLine
            '=========
            strSql_ &= "WHERE (DD.RowID IS NULL)" & vbNewLine
            '=========
            strSql_ &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            ' No type, date or action filter is applied here; any narrowing beyond company and a
            ' missing document line comes from Where_.
            strSql_ &= vbNewLine

            Dim strSql_Where_ As String = ""
            strSql_Where_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            strSql_Where_ &= "SELECT * FROM " & vbNewLine
            strSql_Where_ &= "(" & strSql_ & ")Q" & vbNewLine
            strSql_Where_ &= "WHERE (1=1) " & vbNewLine
            strSql_Where_ &= Where_ & vbNewLine
            strSql_Where_ &= vbNewLine
            '/------------------------------------------------------------------
            SqlCnn.Open()
            SqlCmd.Connection = SqlCnn
            SqlCmd.CommandType = CommandType.Text
            SqlCmd.CommandText = strSql_Where_
            ' Only @GN_Company_ID is needed; the other conditions are fixed text or arrive inside
            ' Where_.
            SqlCmd.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
            '/------------------------------------------------------------------
            DA_.SelectCommand = SqlCmd
            DA_.Fill(DS_)

        Catch SqlExp As SqlException
            With PublicVariables.Err_
                .ErrDesc = SqlExp.Message
                .ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_For_AutoDoc"
            End With
            Throw
        Catch Exp As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_For_AutoDoc"
            End With
            Throw
        Finally
            SqlCmd.Dispose()
            DA_.Dispose()
            If SqlCnn.State = ConnectionState.Open Then SqlCnn.Close()
        End Try
        Return DS_.Tables(0)
    End Function

    '/-------------------------------------------------------------------------------------------
    Public Function Get_TR_RecPayH(ByVal RowID_ As Int64) As Int64
        '/------------------------------------------
        Get_TR_RecPayH = -1
        '/------------------------------------------
        Dim TR_ChequePayD_ As New TR_ChequePayD
        ' Reads TR_RecPayH_ID from the TR_ChequePayD row whose RowID Get_Min_RowID returns for
        ' this header.
        Dim DT_ As DataTable = TR_ChequePayD_.Select_By_RowID(TR_ChequePayD_.Get_Min_RowID(RowID_))
        ' The result stays -1 when that lookup returns no row.
        If DT_.Rows.Count > 0 Then
            Get_TR_RecPayH = Validating.GetNumericValue(DT_.Rows(0)("TR_RecPayH_ID"), -1)
        End If
        '/------------------------------------------
    End Function
    ''' <summary>
    ''' Returns the BN_AccountTransaction_ID of the row with RowID_, or -1 when no row has that
    ''' RowID.
    ''' </summary>
    Public Function Get_BN_AccountTransaction_ID(ByVal RowID_ As Int64) As Int64
        '/------------------------------------------
        Get_BN_AccountTransaction_ID = -1
        '/------------------------------------------
        Dim DT_ = Select_By_RowID(RowID_)
        If DT_.Rows.Count > 0 Then
            ' GetNumericValue receives -1 as its default; -1 is also the value CanEdit and
            ' CanDelete treat as no bank transaction.
            Get_BN_AccountTransaction_ID = Validating.GetNumericValue(DT_.Rows(0)(BN_AccountTransaction_ID), -1)
        End If
        '/------------------------------------------
    End Function
    ''' <summary>
    ''' Runs four checks in order and stops at the first failure: the row exists, it has no
    ''' BN_AccountTransaction_ID, it has at most one TR_ChequePayD row, and any accounting document
    ''' found for it is neither locked nor outside the current financial year. Exceptions thrown by
    ''' the queries it calls are not caught here.
    ''' </summary>
    Public Function CanEdit(ByVal RowID_ As Int64 _
                            , ByVal IsShowErrMsg_ As Boolean _
                            ) As Boolean
        '/-----------------------------
        CanEdit = False
        '/-----------------------------
        PublicVariables.Err_.ClearErr()
        ' A separate instance is enough for this lookup, because Select_By_RowID ignores
        ' Connection and Transaction.
        Dim TR_ChequePayH_ As New TR_ChequePayH
        '/-----------------------------
        If TR_ChequePayH_.Select_By_RowID(RowID_).Rows.Count <= 0 Then
            ' Each failing check sets only ErrDesc and jumps to GoExit_, skipping the CanEdit =
            ' True assignment; ClearErr above ensures the description left behind belongs to this
            ' call.
            PublicVariables.Err_.ErrDesc = "چک انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
            GoTo GoExit_
        End If
        '/-----------------------------
        If Get_BN_AccountTransaction_ID(RowID_) <> -1 Then
            ' A row linked to a bank transaction is refused before any detail or document is
            ' looked at.
            PublicVariables.Err_.ErrDesc = "برگه انتخاب شده بصورت اتوماتیک از طریق سیستم بانکداری تولید شده است، امکان ویرایش وجود ندارد"
            GoTo GoExit_
        End If
        '/-----------------------------
        Dim TR_ChequePayD_ As New TR_ChequePayD
        ' More than one detail row blocks editing; a count of 0 or 1 lets the checks continue.
        If TR_ChequePayD_.Get_Count_RowID(RowID_) > 1 Then
            PublicVariables.Err_.ErrDesc = "بر روی این چک عملیات صورت پذیرفته است، امکان ویرایش وجود ندارد"
            GoTo GoExit_
        End If
        '/-----------------------------
        Dim AC_DocD_ As New Accounting.AC_DocD
        Dim AC_DocH_ As New Accounting.AC_DocH
        '/-----------------------------
        Dim AC_DocH_ID_ As Int64 = AC_DocD_.Get_AC_DocH_ID(Enums.AC_Fix_AutoDoc.TR_ChequePayH, TR_ChequePayD_.Get_Min_RowID(RowID_))
        ' The document is looked up under the TR_ChequePayH auto-document kind through the detail
        ' row Get_Min_RowID returns; a result of -1 skips both document checks.
        If AC_DocH_ID_ <> -1 Then
            Dim DT_Check_AC_DocH_ As DataTable = AC_DocH_.Select_By_RowID(AC_DocH_ID_)
            '/.................
            Dim AC_FinancialYear_ID_ As Int64 = -1
            If DT_Check_AC_DocH_.Rows.Count > 0 Then
                ' If the document header row is missing, the year stays -1 and the test below
                ' rejects the edit unless the current year's RowID is also -1.
                AC_FinancialYear_ID_ = Validating.GetNumericValue(DT_Check_AC_DocH_.Rows(0)("AC_FinancialYear_ID"), -1)
            End If
            '/.................
            If General.Functions.IsLocked(Enums.GN_Fix_LockedRecordsType.AC_DocH_ID, AC_DocH_ID_, False) Then
                ' The lock is tested before the financial year, so a locked document reports the
                ' lock even when it also belongs to another year.
                PublicVariables.Err_.ErrDesc = "سند حسابداری انتخاب شده در دست ویرایش می باشد، امکان ادامه عملیات بر روی این سند وجود ندارد"
                GoTo GoExit_
            End If
            '/.................
            If AC_FinancialYear_ID_ <> PublicVariables.CurrentFinancialYearInfo_.RowID Then
                PublicVariables.Err_.ErrDesc = "سند انتخاب شده مربوط به دوره مالی جاری نمی باشد، امکان ویرایش وجود ندارد"
                GoTo GoExit_
            End If
        End If
        '/-------------------------------
        CanEdit = True
        '/-----------------------------
GoExit_:
        '/-----------------------------
        If CanEdit = False And IsShowErrMsg_ = True Then
            ' MsgErr runs only on failure and only when asked; callers passing False read
            ' Err_.ErrDesc themselves.
            PublicVariables.Err_.MsgErr()
        End If
        '/-----------------------------
    End Function

    ''' <summary>
    ''' Runs the same checks in the same order as CanEdit and differs only in the wording of its
    ''' messages, so keeping the two in step means editing both.
    ''' </summary>
    Public Function CanDelete(ByVal RowID_ As Int64 _
                              , ByVal IsShowErrMsg_ As Boolean _
                              ) As Boolean
        '/-----------------------------
        CanDelete = False
        '/-----------------------------
        PublicVariables.Err_.ClearErr()
        ' Like CanEdit, uses a fresh instance because the lookup does not depend on Connection or
        ' Transaction.
        Dim TR_ChequePayH_ As New TR_ChequePayH
        '/-----------------------------
        If TR_ChequePayH_.Select_By_RowID(RowID_).Rows.Count <= 0 Then
            PublicVariables.Err_.ErrDesc = "چک انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
            GoTo GoExit_
        End If
        '/-----------------------------
        If Get_BN_AccountTransaction_ID(RowID_) <> -1 Then
            ' Bank-generated rows are refused before the detail count and document checks run.
            PublicVariables.Err_.ErrDesc = "برگه انتخاب شده بصورت اتوماتیک از طریق سیستم بانکداری تولید شده است، امکان حذف وجود ندارد"
            GoTo GoExit_
        End If
        '/-----------------------------
        Dim TR_ChequePayD_ As New TR_ChequePayD
        ' As in CanEdit, more than one TR_ChequePayD row blocks the delete.
        If TR_ChequePayD_.Get_Count_RowID(RowID_) > 1 Then
            PublicVariables.Err_.ErrDesc = "بر روی این چک عملیات صورت پذیرفته است، امکان حذف وجود ندارد"
            GoTo GoExit_
        End If
        '/-----------------------------
        Dim AC_DocD_ As New Accounting.AC_DocD
        Dim AC_DocH_ As New Accounting.AC_DocH
        '/-----------------------------
        Dim AC_DocH_ID_ As Int64 = AC_DocD_.Get_AC_DocH_ID(Enums.AC_Fix_AutoDoc.TR_ChequePayH, TR_ChequePayD_.Get_Min_RowID(RowID_))
        If AC_DocH_ID_ <> -1 Then
            Dim DT_Check_AC_DocH_ As DataTable = AC_DocH_.Select_By_RowID(AC_DocH_ID_)
            '/.................
            Dim AC_FinancialYear_ID_ As Int64 = -1
            If DT_Check_AC_DocH_.Rows.Count > 0 Then
                ' A missing document header leaves the year at -1, which fails the current-year
                ' test below.
                AC_FinancialYear_ID_ = Validating.GetNumericValue(DT_Check_AC_DocH_.Rows(0)("AC_FinancialYear_ID"), -1)
            End If
            '/.................
            If General.Functions.IsLocked(Enums.GN_Fix_LockedRecordsType.AC_DocH_ID, AC_DocH_ID_, False) Then
                ' A document locked for editing blocks the delete before its year is compared.
                PublicVariables.Err_.ErrDesc = "سند حسابداری انتخاب شده در دست ویرایش می باشد، امکان ادامه عملیات بر روی این سند وجود ندارد"
                GoTo GoExit_
            End If
            '/.................
            If AC_FinancialYear_ID_ <> PublicVariables.CurrentFinancialYearInfo_.RowID Then
                PublicVariables.Err_.ErrDesc = "سند انتخاب شده مربوط به دوره مالی جاری نمی باشد، امکان حذف وجود ندارد"
                GoTo GoExit_
            End If
        End If
        '/-------------------------------
        CanDelete = True
        '/-----------------------------
GoExit_:
        '/-----------------------------
        If CanDelete = False And IsShowErrMsg_ = True Then
            ' The result is False after any failed check, whether or not the message is shown.
            PublicVariables.Err_.MsgErr()
        End If
        '/-----------------------------
    End Function
End Class
End Namespace
