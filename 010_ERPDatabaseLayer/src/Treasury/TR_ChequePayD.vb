Imports System.Data.SqlClient
Imports WelmeviaLibrary.WelmeviaSQL
Imports WelmeviaLibrary
Imports ERP_Common

Namespace Treasury

''' <summary>
''' Data-access class for the TR_ChequePayD table. Each row records one action taken on a paid
''' cheque and belongs to a TR_ChequePayH header row. Insert_, Update_ and Delete_ run on the
''' connection and transaction the caller supplies. Every Select and Get method opens its own
''' short-lived connection from ERP_Common.PublicVariables.CnString, so those reads ignore
''' Connection_ and Transaction_.
''' </summary>
Public Class TR_ChequePayD

#Region " Properties "

    ''' <summary>
    ''' Used as the prefix for ErrRutine when a lookup records a failure in PublicVariables.Err_,
    ''' for example "ERP_DatabaseLayer.Treasury.TR_ChequePayD.Get_Max_RowID".
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Treasury.TR_ChequePayD."
    ''' <summary>
    ''' Only the Build_*_Command calls use this name. The hand-written SQL in Select_All, the
    ''' Get_*_RowID methods, Select_For_AutoDoc and Get_TR_BankAccount_ID spells the table out
    ''' literally, so renaming the table means changing both.
    ''' </summary>
    Public Const TableName_ As String = "TR_ChequePayD"

    'BaseInfo Properties
    Public Const RowID As String = "RowID"
    ''' <summary>
    ''' These constants are column names. They serve as StructNames entries for the command builders
    ''' and as DataRow indexers in the Get_ methods, so each must match the column exactly.
    ''' </summary>
    Public Const GN_Company_ID As String = "GN_Company_ID"

    'TR_ChequePayD Properties
    Public Const TR_ChequePayH_ID As String = "TR_ChequePayH_ID"
    Public Const TR_Fix_ChequePayAction_ID As String = "TR_Fix_ChequePayAction_ID"
    Public Const GN_Person_ID As String = "GN_Person_ID"
    ''' <summary>
    ''' Insert_ fills this column with the highest existing RowID among rows of the same header,
    ''' which chains each new action row to the latest one before it.
    ''' </summary>
    Public Const TR_ChequePayD_ID As String = "TR_ChequePayD_ID"
    Public Const TR_Fix_ChequeType_ID As String = "TR_Fix_ChequeType_ID"
    Public Const TR_GuarantyType_ID As String = "TR_GuarantyType_ID"
    Public Const TR_GuarantyTypeObverse_ID As String = "TR_GuarantyTypeObverse_ID"
    Public Const TR_RecPayH_ID As String = "TR_RecPayH_ID"
    ''' <summary>
    ''' FDate and FDate2 are stored as strings, not DateTime values. Insert_ and Update_ pass them
    ''' through unchanged.
    ''' </summary>
    Public Const FDate As String = "FDate"
    Public Const FDate2 As String = "FDate2"
    Public Const Tot As String = "Tot"
    Public Const TR_Fix_ChequePayToType_ID As String = "TR_Fix_ChequePayToType_ID"
    Public Const AC_AccountTree_ID_Receiver As String = "AC_AccountTree_ID_Receiver"
    Public Const AC_AccountFloat_ID_Receiver As String = "AC_AccountFloat_ID_Receiver"
    Public Const RowDesc As String = "RowDesc"

    'General Info Properties 
    Public Const InsertedBy As String = "InsertedBy"
    Public Const UpdatedBy As String = "UpdatedBy"
    Public Const FDateInsert As String = "FDateInsert"
    Public Const FDateUpdate As String = "FDateUpdate"
    Public Const FTimeInsert As String = "FTimeInsert"
    Public Const FTimeUpdate As String = "FTimeUpdate"
    Public Const InsertServerDateTime As String = "InsertServerDateTime"
    Public Const UpdateServerDateTime As String = "UpdateServerDateTime"
    Public Const RowUpdateVersion As String = "RowUpdateVersion"

    'Other Properties
    Public Const UniqueIdentifierValue As String = "UniqueIdentifierValue"    ''برای جلوگیری از تکرار ردیفها استفاده شود

#End Region

#Region " Variables "

    ''' <summary>
    ''' Only Insert_, Update_ and Delete_ attach this transaction and the connection below to their
    ''' commands. Both must belong together: the transaction must have been started on that same
    ''' open connection.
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

#Region " Constructors "
    ''' <summary>
    ''' Use this constructor when writing. The caller owns the connection and transaction and must
    ''' commit, roll back and close them; this class never does.
    ''' </summary>
    Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
        Me.Transaction_ = _Transaction
        Me.Connection_ = _Connection
    End Sub

    ''' <summary>
    ''' With this constructor Connection_ stays Nothing, so the write methods can only run after the
    ''' Connection property has been set. The read methods work either way.
    ''' </summary>
    Public Sub New()
    End Sub
#End Region

#Region " Functions "

#Region " CRUD Methods "

    ''' <summary>
    ''' Builds one 20-column insert from the arguments plus company, user and Farsi date/time
    ''' stamps. It returns True only when at least one row was affected. Any object-typed ID passed
    ''' as -1 is stored as NULL.
    ''' </summary>
    Public Function Insert_(ByVal TR_Fix_ChequeType_ID_ As Integer, _
                            ByVal TR_GuarantyType_ID_ As Object, _
                            ByVal TR_GuarantyTypeObverse_ID_ As Object, _
                            ByVal TR_ChequePayH_ID_ As Long, _
                            ByVal TR_Fix_ChequePayAction_ID_ As Enums.TR_Fix_ChequePayAction, _
                            ByVal GN_Person_ID_ As Object, _
                            ByVal FDate_ As String, _
                            ByVal FDate2_ As String, _
                            ByVal Tot_ As Decimal, _
                            ByVal RowDesc_ As String, _
                            ByVal TR_RecPayH_ID_ As Object, _
                            ByVal TR_Fix_ChequePayToType_ID_ As Integer, _
                            ByVal AC_AccountTree_ID_Receiver_ As Object, _
                            ByVal AC_AccountFloat_ID_Receiver_ As Object, _
                            ByVal UniqueIdentifierValue_ As String) As Boolean

        ' Stays False unless ExecuteNonQuery reports affected rows. A caught SqlException
        ' therefore yields False after the message is shown.
        Dim InsertSQL As Boolean = False

        ' This placeholder is replaced by the builder's command. The Finally block disposes
        ' whichever object InsertCommand holds at that point.
        Dim InsertCommand As New SqlCommand

        Try

            '----------------------------------------------
            Dim TR_ChequePayD_ID_ As Object = WelmeviaValidation.GetNumericValue(Get_Max_RowID(TR_ChequePayH_ID_), -1)
            ' MAX over no rows returns NULL, which GetNumericValue maps to -1. For the header's
            ' first detail row the link column is therefore written as NULL. With existing RowIDs
            ' 40 and 57 it becomes 57.
            If TR_ChequePayD_ID_ = -1 Then TR_ChequePayD_ID_ = DBNull.Value
            '----------------------------------------------

            If GN_Person_ID_ = -1 Then GN_Person_ID_ = DBNull.Value

            ' -1 is the caller's "none" sentinel for these optional references. The parameters are
            ' typed Object precisely so that each can be replaced here with DBNull.Value and reach
            ' the column as NULL.
            If TR_GuarantyType_ID_ = -1 Then TR_GuarantyType_ID_ = DBNull.Value

            If TR_GuarantyTypeObverse_ID_ = -1 Then TR_GuarantyTypeObverse_ID_ = DBNull.Value

            If TR_RecPayH_ID_ = -1 Then TR_RecPayH_ID_ = DBNull.Value

            If AC_AccountTree_ID_Receiver_ = -1 Then AC_AccountTree_ID_Receiver_ = DBNull.Value

            If AC_AccountFloat_ID_Receiver_ = -1 Then AC_AccountFloat_ID_Receiver_ = DBNull.Value

            '----------------------------------------------

            Dim GN_Company_ID_ As Integer = ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID
            ' The company ID and the inserting user come from process-wide session state, not from
            ' the arguments. Those globals must be populated before any insert.
            Dim InsertedBy_ As Integer = ERP_Common.PublicVariables.CurrentUserInfo_.RowID

            ' The insert date and time are formatted on the client machine in the Farsi calendar.
            ' They are strings and independent of the server clock.
            Dim FDateInsert_ As String = FarsiDate.strFarsiDate
            Dim FTimeInsert_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()

            '--------------------------------------------------------------------------------------------------------------------------------------
            Dim StructNames(20 - 1) As Object
            ' Names and values are parallel arrays matched by index. Adding a column means growing
            ' both sizes and filling the same slot in each.
            Dim StructValues(20 - 1) As Object

            ' Slot 0 of the names pairs with slot 0 of the values, and so on through slot 19. A
            ' shift in either list would write data into the wrong column.
            StructNames(0) = GN_Company_ID
            StructNames(1) = TR_ChequePayH_ID
            StructNames(2) = FDate
            StructNames(3) = FDate2
            StructNames(4) = Tot
            StructNames(5) = TR_Fix_ChequePayAction_ID
            StructNames(6) = GN_Person_ID
            StructNames(7) = TR_ChequePayD_ID
            StructNames(8) = TR_Fix_ChequeType_ID
            StructNames(9) = TR_GuarantyType_ID
            StructNames(10) = TR_GuarantyTypeObverse_ID
            StructNames(11) = TR_RecPayH_ID
            StructNames(12) = TR_Fix_ChequePayToType_ID
            StructNames(13) = AC_AccountTree_ID_Receiver
            StructNames(14) = AC_AccountFloat_ID_Receiver
            StructNames(15) = RowDesc
            StructNames(16) = UniqueIdentifierValue
            StructNames(17) = InsertedBy
            StructNames(18) = FDateInsert
            StructNames(19) = FTimeInsert

            StructValues(0) = GN_Company_ID_
            StructValues(1) = TR_ChequePayH_ID_
            StructValues(2) = FDate_
            StructValues(3) = FDate2_
            StructValues(4) = Tot_
            StructValues(5) = TR_Fix_ChequePayAction_ID_
            StructValues(6) = GN_Person_ID_
            StructValues(7) = TR_ChequePayD_ID_
            StructValues(8) = TR_Fix_ChequeType_ID_
            StructValues(9) = TR_GuarantyType_ID_
            StructValues(10) = TR_GuarantyTypeObverse_ID_
            StructValues(11) = TR_RecPayH_ID_
            StructValues(12) = TR_Fix_ChequePayToType_ID_
            StructValues(13) = AC_AccountTree_ID_Receiver_
            StructValues(14) = AC_AccountFloat_ID_Receiver_
            StructValues(15) = RowDesc_
            StructValues(16) = UniqueIdentifierValue_
            StructValues(17) = InsertedBy_
            StructValues(18) = FDateInsert_
            StructValues(19) = FTimeInsert_

            ' The builder turns the name/value pairs into the INSERT command. The connection and
            ' transaction are attached afterwards.
            InsertCommand = WelmeviaSQL.Build_Insert_Command(TableName_, StructNames, StructValues)

            InsertCommand.Connection = Connection_
            ' The command must join the caller's transaction. Without it, SqlClient refuses to run
            ' a command on a connection that has a pending local transaction.
            InsertCommand.Transaction = Transaction_

            If InsertCommand.ExecuteNonQuery > 0 Then InsertSQL = True

        Catch ex As SqlClient.SqlException
            ' Only SqlException is caught here. The error is shown through Msg in Farsi form and
            ' swallowed, so callers learn of failure only through the False result. Other
            ' exception types propagate.
            Msg.ErrSql(Msg.GetFarsiException(ex))
        Finally
            InsertCommand.Dispose()
        End Try

        Return InsertSQL

    End Function

    ''' <summary>
    ''' Full update of an existing row, keyed by RowID. The header ID, TR_RecPayH_ID, company,
    ''' UniqueIdentifierValue and insert stamps are not in the column list, so this method never
    ''' changes them.
    ''' </summary>
    Public Function Update_(ByVal RowID_ As Long, _
                            ByVal TR_Fix_ChequeType_ID_ As Integer, _
                            ByVal TR_GuarantyType_ID_ As Object, _
                            ByVal TR_GuarantyTypeObverse_ID_ As Object, _
                            ByVal TR_Fix_ChequePayAction_ID_ As Enums.TR_Fix_ChequePayAction, _
                            ByVal GN_Person_ID_ As Object, _
                            ByVal RowDesc_ As String, _
                            ByVal FDate_ As String, _
                            ByVal FDate2_ As String, _
                            ByVal Tot_ As Decimal, _
                            ByVal TR_Fix_ChequePayToType_ID_ As Integer, _
                            ByVal AC_AccountTree_ID_Receiver_ As Object, _
                            ByVal AC_AccountFloat_ID_Receiver_ As Object) As Boolean

        ' As in Insert_, True only when the UPDATE affected at least one row. A RowID that no
        ' longer exists gives False without raising any error.
        Dim UpdateSQL As Boolean = False

        Dim UpdateCommand As New SqlCommand

        Try

            ' Same -1-to-NULL mapping as Insert_, applied to the optional references this overload
            ' can change.
            If TR_GuarantyType_ID_ = -1 Then TR_GuarantyType_ID_ = DBNull.Value

            If TR_GuarantyTypeObverse_ID_ = -1 Then TR_GuarantyTypeObverse_ID_ = DBNull.Value

            If GN_Person_ID_ = -1 Then GN_Person_ID_ = DBNull.Value

            If AC_AccountTree_ID_Receiver_ = -1 Then AC_AccountTree_ID_Receiver_ = DBNull.Value

            If AC_AccountFloat_ID_Receiver_ = -1 Then AC_AccountFloat_ID_Receiver_ = DBNull.Value

            '----------------------------------------------

            Dim UpdatedBy_ As Integer = ERP_Common.PublicVariables.CurrentUserInfo_.RowID

            ' The update date and time use the same client-side Farsi formatting as the insert
            ' stamps. UpdateServerDateTime below comes from the database server instead.
            Dim FDateUpdate_ As String = FarsiDate.strFarsiDate
            Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()

            ' These two values are SQL text carrying the <<Sql_Keyword>> marker, not literal data.
            ' They hand the builder the server's GETDATE() and an increment of the row's own
            ' current RowUpdateVersion.
            Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
            Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "
            '--------------------------------------------------------------------------------------------------------------------------------------
            Dim StructNames(17 - 1) As Object
            ' The same index pairing as in Insert_ holds here across 17 slots, 0 through 16.
            Dim StructValues(17 - 1) As Object

            StructNames(0) = FDate
            StructNames(1) = RowDesc
            StructNames(2) = TR_Fix_ChequePayAction_ID
            StructNames(3) = GN_Person_ID
            StructNames(4) = FDate2
            StructNames(5) = Tot
            StructNames(6) = TR_Fix_ChequeType_ID
            StructNames(7) = TR_GuarantyType_ID
            StructNames(8) = TR_GuarantyTypeObverse_ID
            StructNames(9) = TR_Fix_ChequePayToType_ID
            StructNames(10) = AC_AccountTree_ID_Receiver
            StructNames(11) = AC_AccountFloat_ID_Receiver
            StructNames(12) = UpdatedBy
            StructNames(13) = FDateUpdate
            StructNames(14) = FTimeUpdate
            StructNames(15) = UpdateServerDateTime
            StructNames(16) = RowUpdateVersion

            StructValues(0) = FDate_
            StructValues(1) = RowDesc_
            StructValues(2) = TR_Fix_ChequePayAction_ID_
            StructValues(3) = GN_Person_ID_
            StructValues(4) = FDate2_
            StructValues(5) = Tot_
            StructValues(6) = TR_Fix_ChequeType_ID_
            StructValues(7) = TR_GuarantyType_ID_
            StructValues(8) = TR_GuarantyTypeObverse_ID_
            StructValues(9) = TR_Fix_ChequePayToType_ID_
            StructValues(10) = AC_AccountTree_ID_Receiver_
            StructValues(11) = AC_AccountFloat_ID_Receiver_
            StructValues(12) = UpdatedBy_
            StructValues(13) = FDateUpdate_
            StructValues(14) = FTimeUpdate_
            StructValues(15) = UpdateServerDateTime_
            StructValues(16) = RowUpdateVersion_
            ' The filter string names @RowID. The parameter is added to the built command
            ' afterwards, so the placeholder text and the AddWithValue name must stay identical.
            UpdateCommand = WelmeviaSQL.Build_Update_Command(TableName_, StructNames, StructValues, "(RowID = @RowID)")

            UpdateCommand.Connection = Connection_
            UpdateCommand.Transaction = Transaction_
            ' RowID is passed as a parameter rather than concatenated into the WHERE text.
            UpdateCommand.Parameters.AddWithValue("@RowID", RowID_)

            If UpdateCommand.ExecuteNonQuery > 0 Then UpdateSQL = True

        Catch ex As SqlClient.SqlException
            Msg.ErrSql(Msg.GetFarsiException(ex))
        Finally
            UpdateCommand.Dispose()
        End Try

        Return UpdateSQL

    End Function

    ''' <summary>
    ''' Narrow overload that changes only FDate and RowDesc. It still stamps the updating user, the
    ''' Farsi date and time, the server time, and bumps RowUpdateVersion.
    ''' </summary>
    Public Function Update_(ByVal RowID_ As Long, _
                        ByVal RowDesc_ As String, _
                        ByVal FDate_ As String) As Boolean

        Dim UpdateSQL As Boolean = False

        Dim UpdateCommand As New SqlCommand

        Try

            Dim UpdatedBy_ As Integer = ERP_Common.PublicVariables.CurrentUserInfo_.RowID

            Dim FDateUpdate_ As String = FarsiDate.strFarsiDate
            Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()

            Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
            Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "
            '--------------------------------------------------------------------------------------------------------------------------------------
            Dim StructNames(7 - 1) As Object
            ' Seven paired slots, 0 through 6, covering the two data columns and five audit
            ' columns.
            Dim StructValues(7 - 1) As Object

            StructNames(0) = FDate
            StructNames(1) = RowDesc
            StructNames(2) = UpdatedBy
            StructNames(3) = FDateUpdate
            StructNames(4) = FTimeUpdate
            StructNames(5) = UpdateServerDateTime
            StructNames(6) = RowUpdateVersion

            StructValues(0) = FDate_
            StructValues(1) = RowDesc_
            StructValues(2) = UpdatedBy_
            StructValues(3) = FDateUpdate_
            StructValues(4) = FTimeUpdate_
            StructValues(5) = UpdateServerDateTime_
            StructValues(6) = RowUpdateVersion_
            ' This uses the same RowID filter and parameter name as the full update above.
            UpdateCommand = WelmeviaSQL.Build_Update_Command(TableName_, StructNames, StructValues, "(RowID = @RowID)")

            UpdateCommand.Connection = Connection_
            UpdateCommand.Transaction = Transaction_
            UpdateCommand.Parameters.AddWithValue("@RowID", RowID_)

            If UpdateCommand.ExecuteNonQuery > 0 Then UpdateSQL = True

        Catch ex As SqlClient.SqlException
            Msg.ErrSql(Msg.GetFarsiException(ex))
        Finally
            UpdateCommand.Dispose()
        End Try

        Return UpdateSQL

    End Function

    ''' <summary>
    ''' Deletes by primary key through the caller's transaction. This method does not consult
    ''' CanEdit, so any edit or lock rules must be checked by the caller first.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Long) As Boolean

        Dim DeleteSql As Boolean = False

        Dim DeleteCommand As New SqlCommand

        Try

            ' This is a one-element array, since the delete is keyed on the RowID column alone.
            Dim StructNames(1 - 1) As Object
            Dim StructValues(1 - 1) As Object

            StructNames(0) = RowID
            StructValues(0) = RowID_

            ' The builder receives RowID as both the condition column and its value, so no
            ' separate WHERE string is passed.
            DeleteCommand = WelmeviaSQL.Build_Delete_Command(TableName_, StructNames, StructValues)

            DeleteCommand.Connection = Connection_
            DeleteCommand.Transaction = Transaction_

            If DeleteCommand.ExecuteNonQuery > 0 Then DeleteSql = True

        Catch ex As SqlClient.SqlException
            Msg.ErrSql(Msg.GetFarsiException(ex))
        Finally
            DeleteCommand.Dispose()
        End Try

        Return DeleteSql

    End Function

    ''' <summary>
    ''' Reads every column of one row. It returns a DataTable with no rows when the RowID does not
    ''' exist, which the Get_ lookup methods and CanEdit rely on.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable

        Dim MyDs As New DataSet
        Dim MyDa As New SqlDataAdapter
        ' This opens a private connection, outside any transaction held in Connection_ and
        ' Transaction_.
        Dim MyCn As New SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim MyCm As New SqlCommand

        Try
            MyCn.Open()

            MyCm = WelmeviaSQL.Build_SelectAll_Command(TableName_, "RowID = @RowID")

            MyCm.Connection = MyCn

            MyCm.Parameters.AddWithValue("@RowID", RowID_)
            MyDa.SelectCommand = MyCm
            MyDa.Fill(MyDs)

        Catch ex As SqlClient.SqlException
            Msg.ErrSql(Msg.GetFarsiException(ex))
            ' Unlike the other read methods, this one rethrows after showing the message. The
            ' return line is then never reached, and the SqlException propagates to callers such
            ' as CanEdit and the Get_ helpers.
            Throw
        Finally
            MyCm.Dispose()
            MyDa.Dispose()

            If MyCn.State = ConnectionState.Open Then
                MyCn.Close()
            End If
        End Try

        ' On success Fill has always created at least one table, even if it is empty.
        Return MyDs.Tables(0)

    End Function
    ''' <summary>
    ''' Lists all detail rows of one header together with display names. For rows whose action
    ''' produces an automatic accounting document, it also returns that document's header ID, number
    ''' and financial year. Where_ is appended verbatim to an outer query over these results.
    ''' </summary>
    Public Function Select_All(ByVal TR_ChequePayH_ID_ As Long, ByVal Where_ As String) As DataTable

        Dim MyDs As New DataSet
        Dim MyDa As New SqlDataAdapter
        Dim MyCn As New SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim MyCm As New SqlCommand

        Try
            Dim SelectCore As String = ""
            ' A.* is followed by computed columns. The _N suffix marks display names and _C marks
            ' codes, both taken from the LEFT JOINed lookup tables.
            SelectCore &= "SELECT A.*" & vbCrLf
            SelectCore &= ",FCPA.RowName AS TR_Fix_ChequePayAction_ID_N" & vbCrLf
            SelectCore &= ",FCPA.StatusName AS StatusName" & vbCrLf
            SelectCore &= ",P.RowCode AS GN_Person_ID_C" & vbCrLf
            SelectCore &= ",P.RowName AS GN_Person_ID_N" & vbCrLf
            SelectCore &= ",FCT.RowName AS TR_Fix_ChequeType_ID_N " & vbCrLf
            SelectCore &= ",FGT.RowName AS TR_GuarantyType_ID_N " & vbCrLf
            SelectCore &= ",FGTO.RowName AS TR_GuarantyTypeObverse_ID_N " & vbCrLf
            ' This combines the receipt/payment type name with the document number. When the row
            ' has no TR_RecPayH, the NULL operands make the whole expression NULL under SQL
            ' Server's default NULL-concatenation behaviour.
            SelectCore &= ",FRPT.RowName + N' ' + CAST(RPH.DocNo AS NVARCHAR(100)) AS TR_RecPayH_DocNo " & vbCrLf
            SelectCore &= "" & vbCrLf

            SelectCore &= ",CASE " & vbCrLf
            ' The action decides which of the four document joins supplies the value. Register and
            ' Remove_chequeAfterActionTransfer share DD1. The enum values are compiled into the
            ' SQL text, so renumbering the enum changes the query automatically.
            SelectCore &= "	WHEN A.TR_Fix_ChequePayAction_ID IN(" & CInt(Enums.TR_Fix_ChequePayAction.Register) & "," & CInt(Enums.TR_Fix_ChequePayAction.Remove_chequeAfterActionTransfer) & ") THEN DD1.AC_DocH_ID" & vbCrLf
            SelectCore &= "	WHEN A.TR_Fix_ChequePayAction_ID = " & CInt(Enums.TR_Fix_ChequePayAction.RegisterRemove) & " THEN DD2.AC_DocH_ID" & vbCrLf
            SelectCore &= "	WHEN A.TR_Fix_ChequePayAction_ID = " & CInt(Enums.TR_Fix_ChequePayAction.ChequeReceiver) & " THEN DD3.AC_DocH_ID" & vbCrLf
            SelectCore &= "	WHEN A.TR_Fix_ChequePayAction_ID = " & CInt(Enums.TR_Fix_ChequePayAction.ChequeReceiverRemove) & " THEN DD4.AC_DocH_ID" & vbCrLf
            ' Actions not listed, such as PayChequeToOtherPerson, match no WHEN. For those rows
            ' AC_DocH_ID, DocNo and AC_FinancialYear_ID_N are NULL.
            SelectCore &= "END AS AC_DocH_ID" & vbCrLf

            SelectCore &= ",CASE " & vbCrLf
            ' This CASE mirrors the one above but reads the document number from the matching DH
            ' alias.
            SelectCore &= "	WHEN A.TR_Fix_ChequePayAction_ID IN(" & CInt(Enums.TR_Fix_ChequePayAction.Register) & "," & CInt(Enums.TR_Fix_ChequePayAction.Remove_chequeAfterActionTransfer) & ") THEN DH1.DocNo" & vbCrLf
            SelectCore &= "	WHEN A.TR_Fix_ChequePayAction_ID = " & CInt(Enums.TR_Fix_ChequePayAction.RegisterRemove) & " THEN DH2.DocNo" & vbCrLf
            SelectCore &= "	WHEN A.TR_Fix_ChequePayAction_ID = " & CInt(Enums.TR_Fix_ChequePayAction.ChequeReceiver) & " THEN DH3.DocNo" & vbCrLf
            SelectCore &= "	WHEN A.TR_Fix_ChequePayAction_ID = " & CInt(Enums.TR_Fix_ChequePayAction.ChequeReceiverRemove) & " THEN DH4.DocNo" & vbCrLf
            SelectCore &= "END AS DocNo" & vbCrLf

            SelectCore &= ",CASE " & vbCrLf
            ' Here the financial year name comes from the FY alias that matches the chosen
            ' document header.
            SelectCore &= "	WHEN A.TR_Fix_ChequePayAction_ID IN(" & CInt(Enums.TR_Fix_ChequePayAction.Register) & "," & CInt(Enums.TR_Fix_ChequePayAction.Remove_chequeAfterActionTransfer) & ") THEN FY1.RowName" & vbCrLf
            SelectCore &= "	WHEN A.TR_Fix_ChequePayAction_ID = " & CInt(Enums.TR_Fix_ChequePayAction.RegisterRemove) & " THEN FY2.RowName" & vbCrLf
            SelectCore &= "	WHEN A.TR_Fix_ChequePayAction_ID = " & CInt(Enums.TR_Fix_ChequePayAction.ChequeReceiver) & " THEN FY3.RowName" & vbCrLf
            SelectCore &= "	WHEN A.TR_Fix_ChequePayAction_ID = " & CInt(Enums.TR_Fix_ChequePayAction.ChequeReceiverRemove) & " THEN FY4.RowName" & vbCrLf
            SelectCore &= "END AS AC_FinancialYear_ID_N" & vbCrLf

            SelectCore &= ",U1.RowName AS InsertedBy_N" & vbCrLf
            SelectCore &= ",U2.RowName AS UpdatedBy_N" & vbCrLf
            ' All joins are LEFT, so each detail row of the header appears even when its lookups
            ' or documents are missing. A detail row matched by several AC_DocD lines for the same
            ' AutoDocID would appear once per line.
            SelectCore &= "FROM TR_ChequePayD A " & vbCrLf
            SelectCore &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
            SelectCore &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
            SelectCore &= "LEFT JOIN TR_Fix_ChequePayAction FCPA ON A.TR_Fix_ChequePayAction_ID = FCPA.RowID" & vbCrLf
            SelectCore &= "LEFT JOIN TR_Fix_ChequeType FCT ON A.TR_Fix_ChequeType_ID = FCT.RowID" & vbCrLf
            SelectCore &= "LEFT JOIN TR_GuarantyType FGT ON A.TR_GuarantyType_ID = FGT.RowID" & vbCrLf
            SelectCore &= "LEFT JOIN TR_GuarantyTypeObverse FGTO ON A.TR_GuarantyTypeObverse_ID = FGTO.RowID" & vbCrLf
            SelectCore &= "LEFT JOIN GN_Person P ON A.GN_Person_ID = P.RowID" & vbCrLf
            SelectCore &= "LEFT JOIN TR_RecPayH RPH ON A.TR_RecPayH_ID = RPH.RowID" & vbCrLf
            SelectCore &= "LEFT JOIN TR_Fix_RecPayType FRPT ON RPH.TR_Fix_RecPayType_ID = FRPT.RowID" & vbCrLf

            ' Each DD join requires three things: the auto-document type, AutoDoc_Recognition set
            ' to Yes, and the detail row's own action. For a given row, at most the join belonging
            ' to its action can match.
            SelectCore &= "LEFT JOIN AC_DocD DD1 ON A.RowID = DD1.AutoDocID AND DD1.AC_Fix_AutoDoc_ID = " & CInt(Enums.AC_Fix_AutoDoc.Cheque_Register) & " AND DD1.AutoDoc_Recognition = " & CInt(Enums.Ordinary.Yes) & " AND A.TR_Fix_ChequePayAction_ID IN(" & CInt(Enums.TR_Fix_ChequePayAction.Register) & "," & CInt(Enums.TR_Fix_ChequePayAction.Remove_chequeAfterActionTransfer) & ")" & vbCrLf
            SelectCore &= "LEFT JOIN AC_DocD DD2 ON A.RowID = DD2.AutoDocID AND DD2.AC_Fix_AutoDoc_ID = " & CInt(Enums.AC_Fix_AutoDoc.Cheque_RegisterRemove) & " AND DD2.AutoDoc_Recognition = " & CInt(Enums.Ordinary.Yes) & " AND A.TR_Fix_ChequePayAction_ID = " & CInt(Enums.TR_Fix_ChequePayAction.RegisterRemove) & vbCrLf
            SelectCore &= "LEFT JOIN AC_DocD DD3 ON A.RowID = DD3.AutoDocID AND DD3.AC_Fix_AutoDoc_ID = " & CInt(Enums.AC_Fix_AutoDoc.Cheque_ChequeReceiver) & " AND DD3.AutoDoc_Recognition = " & CInt(Enums.Ordinary.Yes) & " AND A.TR_Fix_ChequePayAction_ID = " & CInt(Enums.TR_Fix_ChequePayAction.ChequeReceiver) & vbCrLf
            SelectCore &= "LEFT JOIN AC_DocD DD4 ON A.RowID = DD4.AutoDocID AND DD4.AC_Fix_AutoDoc_ID = " & CInt(Enums.AC_Fix_AutoDoc.Cheque_ChequeReceiverRemove) & " AND DD4.AutoDoc_Recognition = " & CInt(Enums.Ordinary.Yes) & " AND A.TR_Fix_ChequePayAction_ID = " & CInt(Enums.TR_Fix_ChequePayAction.ChequeReceiverRemove) & vbCrLf
            ' Each DH alias depends on its DD alias. When DD found nothing, the DH and FY aliases
            ' are NULL as well.
            SelectCore &= "LEFT JOIN AC_DocH DH1 ON DD1.AC_DocH_ID = DH1.RowID" & vbCrLf
            SelectCore &= "LEFT JOIN AC_DocH DH2 ON DD2.AC_DocH_ID = DH2.RowID" & vbCrLf
            SelectCore &= "LEFT JOIN AC_DocH DH3 ON DD3.AC_DocH_ID = DH3.RowID" & vbCrLf
            SelectCore &= "LEFT JOIN AC_DocH DH4 ON DD4.AC_DocH_ID = DH4.RowID" & vbCrLf
            SelectCore &= "LEFT JOIN AC_FinancialYear FY1 ON DH1.AC_FinancialYear_ID = FY1.RowID" & vbCrLf
            SelectCore &= "LEFT JOIN AC_FinancialYear FY2 ON DH2.AC_FinancialYear_ID = FY2.RowID" & vbCrLf
            SelectCore &= "LEFT JOIN AC_FinancialYear FY3 ON DH3.AC_FinancialYear_ID = FY3.RowID" & vbCrLf
            SelectCore &= "LEFT JOIN AC_FinancialYear FY4 ON DH4.AC_FinancialYear_ID = FY4.RowID" & vbCrLf

            ' The header filter sits in the inner query. The outer WHERE can therefore only narrow
            ' this header's rows.
            SelectCore &= "WHERE (A.TR_ChequePayH_ID = @TR_ChequePayH_ID)" & vbCrLf
            SelectCore &= "" & vbCrLf

            Dim Sql As String = ""
            ' Dirty reads are allowed for this session. The list may show rows from transactions
            ' that have not yet committed.
            Sql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf

            Sql &= "SELECT * FROM " & vbCrLf
            ' Wrapping the query as derived table Q lets Where_ refer to computed aliases such as
            ' DocNo or StatusName directly.
            Sql &= "(" & SelectCore & ")Q" & vbCrLf
            Sql &= "WHERE (1=1) " & vbCrLf
            ' Where_ must start with AND or be empty, because it follows WHERE (1=1). For example,
            ' "AND (DocNo IS NULL)" keeps only rows with no matching document.
            Sql &= Where_ & vbCrLf
            Sql &= "" & vbCrLf

            MyCn.Open()

            MyCm.Connection = MyCn
            MyCm.CommandType = CommandType.Text
            MyCm.CommandText = Sql

            ' The header ID is the only bound parameter. Anything in Where_ is literal SQL text.
            MyCm.Parameters.AddWithValue("@TR_ChequePayH_ID", TR_ChequePayH_ID_)
            MyDa.SelectCommand = MyCm
            MyDa.Fill(MyDs)

        Catch ex As SqlClient.SqlException
            ' The error is shown but not rethrown. Execution continues to the guard below.
            Msg.ErrSql(Msg.GetFarsiException(ex))
        Finally
            MyCm.Dispose()
            MyDa.Dispose()

            If MyCn.State = ConnectionState.Open Then
                MyCn.Close()
            End If
        End Try

        ' When the query failed before Fill created a table, an empty DataTable is returned
        ' instead of raising an error.
        If MyDs.Tables.Count = 0 Then Return New DataTable
        Return MyDs.Tables(0)

    End Function

#End Region

    ''' <summary>
    ''' Lowest RowID among the header's detail rows. It returns -1 when the header has none or when
    ''' the query fails.
    ''' </summary>
    Public Function Get_Min_RowID(ByVal TR_ChequePayH_ID_ As Long) As Long

        Dim IntObj As Long = -1

        Dim MyCn As New SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim MyCm As New SqlCommand

        Try
            Dim Sql As String = ""
            Sql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf

            Sql &= "SELECT MIN(A.RowID) " & vbCrLf
            Sql &= "FROM TR_ChequePayD A" & vbCrLf
            Sql &= "WHERE (A.TR_ChequePayH_ID = @TR_ChequePayH_ID)" & vbCrLf
            Sql &= "" & vbCrLf

            MyCn.Open()

            MyCm.Connection = MyCn
            MyCm.CommandType = CommandType.Text
            MyCm.CommandText = Sql

            MyCm.Parameters.AddWithValue("@TR_ChequePayH_ID", TR_ChequePayH_ID_)

            ' ExecuteScalar yields DBNull for MIN over no rows. GetNumericValue turns that into -1
            ' before the conversion to Int64.
            IntObj = Convert.ToInt64(WelmeviaValidation.GetNumericValue(MyCm.ExecuteScalar(), -1))

        Catch ex As SqlClient.SqlException
            ' Failures are recorded in the shared PublicVariables.Err_ instead of being thrown.
            ' Callers can tell an error from an empty header only by inspecting Err_.
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = CStr(Err.Number) & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_Min_RowID"
            End With
        Catch ex As Exception
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_ & "Get_Min_RowID"
            End With
        Finally
            ' The command is released by dropping the reference, and the connection is closed only
            ' if it reached the Open state.
            MyCm = Nothing

            If MyCn.State = ConnectionState.Open Then
                MyCn.Close()
            End If
        End Try

        Return IntObj

    End Function

    ''' <summary>
    ''' Highest RowID among the header's detail rows, or -1. Insert_ uses this to fill
    ''' TR_ChequePayD_ID for the new row.
    ''' </summary>
    Public Function Get_Max_RowID(ByVal TR_ChequePayH_ID_ As Long) As Long

        Dim IntObj As Long = -1

        Dim MyCn As New SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim MyCm As New SqlCommand

        Try
            Dim Sql As String = ""
            Sql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf

            Sql &= "SELECT MAX(A.RowID) " & vbCrLf
            Sql &= "FROM TR_ChequePayD A" & vbCrLf
            Sql &= "WHERE (A.TR_ChequePayH_ID = @TR_ChequePayH_ID)" & vbCrLf
            Sql &= "" & vbCrLf

            MyCn.Open()

            MyCm.Connection = MyCn
            MyCm.CommandType = CommandType.Text
            MyCm.CommandText = Sql

            MyCm.Parameters.AddWithValue("@TR_ChequePayH_ID", TR_ChequePayH_ID_)

            ' It reads through its own connection, not the caller's transaction connection, under
            ' READ UNCOMMITTED.
            IntObj = Convert.ToInt64(WelmeviaValidation.GetNumericValue(MyCm.ExecuteScalar(), -1))

        Catch ex As SqlClient.SqlException
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = CStr(Err.Number) & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_Max_RowID"
            End With
        Catch ex As Exception
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_ & "Get_Max_RowID"
            End With
        Finally
            MyCm = Nothing

            If MyCn.State = ConnectionState.Open Then
                MyCn.Close()
            End If
        End Try

        Return IntObj

    End Function

    ''' <summary>
    ''' Number of detail rows under the header. COUNT returns 0 rather than NULL for an empty
    ''' header, so -1 here means only that the query failed.
    ''' </summary>
    Public Function Get_Count_RowID(ByVal TR_ChequePayH_ID_ As Long) As Long

        Dim IntObj As Long = -1

        Dim MyCn As New SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim MyCm As New SqlCommand

        Try
            Dim Sql As String = ""
            Sql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf

            Sql &= "SELECT COUNT(A.RowID) " & vbCrLf
            Sql &= "FROM TR_ChequePayD A" & vbCrLf
            Sql &= "WHERE (A.TR_ChequePayH_ID = @TR_ChequePayH_ID)" & vbCrLf
            Sql &= "" & vbCrLf

            MyCn.Open()

            MyCm.Connection = MyCn
            MyCm.CommandType = CommandType.Text
            MyCm.CommandText = Sql

            MyCm.Parameters.AddWithValue("@TR_ChequePayH_ID", TR_ChequePayH_ID_)

            IntObj = Convert.ToInt64(WelmeviaValidation.GetNumericValue(MyCm.ExecuteScalar(), -1))

        Catch ex As SqlClient.SqlException
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = CStr(Err.Number) & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_Count_RowID"
            End With
        Catch ex As Exception
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_ & "Get_Count_RowID"
            End With
        Finally
            MyCm = Nothing

            If MyCn.State = ConnectionState.Open Then
                MyCn.Close()
            End If
        End Try

        Return IntObj

    End Function

    ''' <summary>
    ''' Lists the current company's detail rows with the given actions that have no automatic
    ''' accounting document yet. Rows are also excluded when they are already tied to a TR_RecPayH
    ''' or to a banking transaction. Cheque book, bank account and coffer details are joined in. The
    ''' IDs argument selects both the document type to check and the action filter.
    ''' </summary>
    Public Function Select_For_AutoDoc(ByVal TR_Fix_ChequePayAction_IDs_ As String, ByVal Where_ As String) As DataTable

        Dim MyDs As New DataSet
        ' The table is created up front, so any caught failure returns an empty table rather than
        ' Nothing.
        Dim MyDt As New DataTable
        Dim MyDa As New SqlDataAdapter
        Dim MyCn As New SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim MyCm As New SqlCommand

        Try
            Dim SelectCore As String = ""
            SelectCore &= "SELECT A.RowID" & vbCrLf
            SelectCore &= ",A.FDate" & vbCrLf
            SelectCore &= ",A.RowDesc" & vbCrLf
            SelectCore &= ",A.TR_ChequePayD_ID" & vbCrLf
            SelectCore &= ",FCPA.StatusName" & vbCrLf
            SelectCore &= ",CPH.FDate1" & vbCrLf
            SelectCore &= ",A.FDate2 " & vbCrLf
            SelectCore &= ",CPH.IsTodayCheque " & vbCrLf
            SelectCore &= ",CPH.Babat " & vbCrLf
            SelectCore &= ",A.Tot " & vbCrLf
            SelectCore &= ",CPH.RowDesc AS TR_ChequePayH_RowDesc" & vbCrLf
            SelectCore &= ",P.RowCode AS GN_Person_ID_C" & vbCrLf
            SelectCore &= ",P.RowName AS GN_Person_ID_N" & vbCrLf
            SelectCore &= ",C.RowName AS TR_Coffer_ID_N" & vbCrLf
            SelectCore &= ",CBP.Serial" & vbCrLf
            SelectCore &= ",BA.RowCode AS TR_BankAccount_ID_C" & vbCrLf
            SelectCore &= ",BA.RowName AS TR_BankAccount_ID_N" & vbCrLf
            SelectCore &= ",U1.RowName AS InsertedBy_N" & vbCrLf
            SelectCore &= ",U2.RowName AS UpdatedBy_N" & vbCrLf
            SelectCore &= "FROM TR_ChequePayD A " & vbCrLf
            ' The cheque book, its page and its bank account are reached through the header row,
            ' not the detail row.
            SelectCore &= "LEFT JOIN TR_ChequePayH CPH ON A.TR_ChequePayH_ID = CPH.RowID" & vbCrLf
            SelectCore &= "LEFT JOIN TR_Fix_ChequePayAction FCPA ON A.TR_Fix_ChequePayAction_ID = FCPA.RowID" & vbCrLf
            SelectCore &= "LEFT JOIN GN_Person P ON A.GN_Person_ID = P.RowID" & vbCrLf
            SelectCore &= "LEFT JOIN TR_Coffer C ON CPH.TR_Coffer_ID = C.RowID" & vbCrLf
            SelectCore &= "LEFT JOIN TR_ChequeBookPage CBP ON CPH.TR_ChequeBookPage_ID = CBP.RowID" & vbCrLf
            SelectCore &= "LEFT JOIN TR_ChequeBook CB ON CBP.TR_ChequeBook_ID = CB.RowID" & vbCrLf
            SelectCore &= "LEFT JOIN TR_BankAccount BA ON CB.TR_BankAccount_ID = BA.RowID" & vbCrLf
            SelectCore &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
            SelectCore &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf

            ' The match is an exact string comparison. Only the two-action list with Register's
            ' value first, then a comma, then Remove_chequeAfterActionTransfer's, with no spaces,
            ' selects the Cheque_Register document. The same IDs in the other order, or with a
            ' space, fall to Case Else.
            Select Case TR_Fix_ChequePayAction_IDs_
                Case CInt(Enums.TR_Fix_ChequePayAction.Register) & "," & CInt(Enums.TR_Fix_ChequePayAction.Remove_chequeAfterActionTransfer)
                    SelectCore &= "LEFT JOIN AC_DocD DD ON A.RowID = DD.AutoDocID AND DD.AC_Fix_AutoDoc_ID = " & CInt(Enums.AC_Fix_AutoDoc.Cheque_Register) & " AND DD.AutoDoc_Recognition = " & CInt(Enums.Ordinary.Yes) & vbCrLf
                Case CStr(CInt(Enums.TR_Fix_ChequePayAction.RegisterRemove))
                    SelectCore &= "LEFT JOIN AC_DocD DD ON A.RowID = DD.AutoDocID AND DD.AC_Fix_AutoDoc_ID = " & CInt(Enums.AC_Fix_AutoDoc.Cheque_RegisterRemove) & " AND DD.AutoDoc_Recognition = " & CInt(Enums.Ordinary.Yes) & vbCrLf
                Case CStr(CInt(Enums.TR_Fix_ChequePayAction.ChequeReceiver))
                    SelectCore &= "LEFT JOIN AC_DocD DD ON A.RowID = DD.AutoDocID AND DD.AC_Fix_AutoDoc_ID = " & CInt(Enums.AC_Fix_AutoDoc.Cheque_ChequeReceiver) & " AND DD.AutoDoc_Recognition = " & CInt(Enums.Ordinary.Yes) & vbCrLf
                Case CStr(CInt(Enums.TR_Fix_ChequePayAction.ChequeReceiverRemove))
                    SelectCore &= "LEFT JOIN AC_DocD DD ON A.RowID = DD.AutoDocID AND DD.AC_Fix_AutoDoc_ID = " & CInt(Enums.AC_Fix_AutoDoc.Cheque_ChequeReceiverRemove) & " AND DD.AutoDoc_Recognition = " & CInt(Enums.Ordinary.Yes) & vbCrLf
                ' With the empty join, DD.RowID is NULL for every row. The "no document yet" test
                ' below then passes for all rows whose action matches.
                Case Else '---PayChequeToOtherPerson (no automatic document), no action or another list: DD matches nothing
                    SelectCore &= "LEFT JOIN AC_DocD DD ON 1 = 0" & vbCrLf
            End Select


            ' This anti-join keeps only detail rows that have no recognised automatic document
            ' line of the selected type.
            SelectCore &= "WHERE (DD.RowID IS NULL)" & vbCrLf
            SelectCore &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SelectCore &= "AND (A.TR_RecPayH_ID IS NULL)" & vbCrLf
            ' An empty or blank IDs string skips the action filter entirely. Every action of the
            ' company is then returned, with no document check, because of Case Else.
            If TR_Fix_ChequePayAction_IDs_.Trim.Length > 0 Then
                ' The IDs text is spliced into IN(...) as is, so it must be a comma-separated list
                ' of integers.
                SelectCore &= "AND (A.TR_Fix_ChequePayAction_ID IN(" & TR_Fix_ChequePayAction_IDs_ & ") )" & vbCrLf
            End If
            ' Rows carrying a banking transaction ID are excluded, as are rows linked to a
            ' receipt/payment header on the line above.
            SelectCore &= "AND (A.BN_AccountTransaction_ID IS NULL)" & vbCrLf
            SelectCore &= "" & vbCrLf

            Dim Sql As String = ""
            Sql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf

            Sql &= "SELECT * FROM " & vbCrLf
            Sql &= "(" & SelectCore & ")Q" & vbCrLf
            Sql &= "WHERE (1=1) " & vbCrLf
            ' As in Select_All, Where_ is appended after WHERE (1=1) and should begin with AND. It
            ' can refer to any column alias of Q.
            Sql &= Where_ & vbCrLf
            Sql &= "" & vbCrLf

            MyCn.Open()

            MyCm.Connection = MyCn
            MyCm.CommandType = CommandType.Text
            MyCm.CommandText = Sql

            ' The company comes from the session rather than from an argument, so the result is
            ' always limited to the current company.
            MyCm.Parameters.AddWithValue("@GN_Company_ID", ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID)

            MyDa.SelectCommand = MyCm
            MyDa.Fill(MyDs)
            ' MyDt is replaced only after a successful Fill. On any failure it stays the empty
            ' table created above.
            MyDt = MyDs.Tables(0)

        Catch ex As SqlClient.SqlException
            ' Errors are logged to Err_ and not shown. Callers receive an empty table with no
            ' other signal.
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = CStr(Err.Number) & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_For_AutoDoc"
            End With
        Catch ex As Exception
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_ & "Select_For_AutoDoc"
            End With
        Finally
            MyCm.Dispose()
            MyDa.Dispose()

            If MyCn.State = ConnectionState.Open Then
                MyCn.Close()
            End If
        End Try

        Return MyDt

    End Function

    ''' <summary>
    ''' It loads the whole row through Select_By_RowID and returns TR_RecPayH_ID. It gives -1 when
    ''' the row is missing or the column is NULL; a SqlException from the read propagates. The five
    ''' Get_ helpers that follow use the same pattern for their own columns.
    ''' </summary>
    Public Function Get_TR_RecPayH(ByVal RowID_ As Long) As Long

        Dim MyIntObj As Long = -1
        ' Each of these helpers opens a separate connection and reads a full row, so calling
        ' several of them for one RowID repeats the same query.
        Dim MyDt As DataTable = Select_By_RowID(RowID_)

        If MyDt.Rows.Count > 0 Then
            MyIntObj = Convert.ToInt64(WelmeviaValidation.GetNumericValue(MyDt.Rows(0)(TR_RecPayH_ID), -1))
        End If

        Return MyIntObj

    End Function

    Public Function Get_TR_ChequePayH_ID(ByVal RowID_ As Long) As Long

        Dim MyIntObj As Long = -1
        Dim MyDt As DataTable = Select_By_RowID(RowID_)

        If MyDt.Rows.Count > 0 Then
            ' CanEdit relies on this header ID, through Get_BN_AccountTransaction_ID, to reach the
            ' header's banking link.
            MyIntObj = Convert.ToInt64(WelmeviaValidation.GetNumericValue(MyDt.Rows(0)(TR_ChequePayH_ID), -1))
        End If

        Return MyIntObj

    End Function

    Public Function Get_GN_Person_ID(ByVal RowID_ As Long) As Long

        Dim MyIntObj As Long = -1
        Dim MyDt As DataTable = Select_By_RowID(RowID_)

        If MyDt.Rows.Count > 0 Then
            MyIntObj = Convert.ToInt64(WelmeviaValidation.GetNumericValue(MyDt.Rows(0)(GN_Person_ID), -1))
        End If

        Return MyIntObj

    End Function

    Public Function Get_AC_AccountTree_ID_Receiver(ByVal RowID_ As Long) As Long

        Dim MyIntObj As Long = -1
        Dim MyDt As DataTable = Select_By_RowID(RowID_)

        If MyDt.Rows.Count > 0 Then
            MyIntObj = Convert.ToInt64(WelmeviaValidation.GetNumericValue(MyDt.Rows(0)(AC_AccountTree_ID_Receiver), -1))
        End If

        Return MyIntObj

    End Function

    Public Function Get_AC_AccountFloat_ID_Receiver(ByVal RowID_ As Long) As Long

        Dim MyIntObj As Long = -1
        Dim MyDt As DataTable = Select_By_RowID(RowID_)

        If MyDt.Rows.Count > 0 Then
            MyIntObj = Convert.ToInt64(WelmeviaValidation.GetNumericValue(MyDt.Rows(0)(AC_AccountFloat_ID_Receiver), -1))
        End If

        Return MyIntObj

    End Function

    Public Function Get_TR_Fix_ChequePayToType_ID(ByVal RowID_ As Long) As Long

        Dim MyIntObj As Long = -1
        Dim MyDt As DataTable = Select_By_RowID(RowID_)

        If MyDt.Rows.Count > 0 Then
            MyIntObj = Convert.ToInt64(WelmeviaValidation.GetNumericValue(MyDt.Rows(0)(TR_Fix_ChequePayToType_ID), -1))
        End If

        Return MyIntObj

    End Function

    Public Function Get_TR_Fix_ChequePayAction_ID(ByVal RowID_ As Long) As Long

        Dim MyIntObj As Long = -1
        Dim MyDt As DataTable = Select_By_RowID(RowID_)

        If MyDt.Rows.Count > 0 Then
            ' The stored action ID is returned as Long, while CanEdit reads the same column itself
            ' as Int32 to compare it with the enum.
            MyIntObj = Convert.ToInt64(WelmeviaValidation.GetNumericValue(MyDt.Rows(0)(TR_Fix_ChequePayAction_ID), -1))
        End If

        Return MyIntObj

    End Function

    ''' <summary>
    ''' Follows the chain detail → header → cheque book page → cheque book → bank account and
    ''' returns the account ID. It returns -1 when the RowID does not exist, when any link in the
    ''' chain is NULL, or when the query fails.
    ''' </summary>
    Public Function Get_TR_BankAccount_ID(ByVal RowID_ As Long) As Long

        Dim IntObj As Long = -1

        Dim MyCn As New SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim MyCm As New SqlCommand

        Try
            Dim Sql As String = ""
            Sql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf

            Sql &= "SELECT CB.TR_BankAccount_ID " & vbCrLf
            Sql &= "FROM TR_ChequePayD A" & vbCrLf
            Sql &= "LEFT JOIN TR_ChequePayH CPH ON A.TR_ChequePayH_ID = CPH.RowID" & vbCrLf
            Sql &= "LEFT JOIN TR_ChequeBookPage CBP ON CPH.TR_ChequeBookPage_ID = CBP.RowID" & vbCrLf
            Sql &= "LEFT JOIN TR_ChequeBook CB ON CBP.TR_ChequeBook_ID = CB.RowID" & vbCrLf
            Sql &= "WHERE (A.RowID = @RowID)" & vbCrLf
            Sql &= "" & vbCrLf

            MyCn.Open()

            MyCm.Connection = MyCn
            ' The timeout is set in seconds, so this query may run for over half an hour before
            ' SqlClient gives up. The other queries keep the default.
            MyCm.CommandTimeout = 2000
            MyCm.CommandType = CommandType.Text
            MyCm.CommandText = Sql

            MyCm.Parameters.AddWithValue("@RowID", RowID_)

            ' No matching row makes ExecuteScalar return Nothing, and a broken LEFT JOIN chain
            ' returns DBNull. GetNumericValue maps both to -1.
            IntObj = Convert.ToInt64(WelmeviaValidation.GetNumericValue(MyCm.ExecuteScalar(), -1))

        Catch ex As SqlClient.SqlException
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = CStr(Err.Number) & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_TR_BankAccount_ID"
            End With
        Catch ex As Exception
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_ & "Get_TR_BankAccount_ID"
            End With
        Finally
            MyCm = Nothing

            If MyCn.State = ConnectionState.Open Then
                MyCn.Close()
            End If
        End Try

        Return IntObj

    End Function

    ''' <summary>
    ''' Two hops: the detail row gives its header ID, and TR_ChequePayH returns that header's
    ''' banking transaction ID. A missing detail row sends -1 as the header ID.
    ''' </summary>
    Public Function Get_BN_AccountTransaction_ID(ByVal RowID_ As Long) As Long

        Dim IntObj As Long = -1
        Dim MyTR_ChequePayH As New TR_ChequePayH

        IntObj = MyTR_ChequePayH.Get_BN_AccountTransaction_ID(Get_TR_ChequePayH_ID(RowID_))

        Return IntObj
    End Function

    ''' <summary>
    ''' Decides whether a detail row may be edited, checking in order and stopping at the first
    ''' failure. The row must exist. Its header must not come from the banking system. Its automatic
    ''' accounting document, if any, must not be locked and must belong to the current financial
    ''' year. The failure text is left in Err_ and shown only when IsShowErrMsg_ is True.
    ''' </summary>
    Public Function CanEdit(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean

        Dim BlnRet As Boolean = False

        ' Clearing Err_ first means any message present afterwards comes from this check alone.
        ERP_Common.PublicVariables.Err_.ClearErr()

        Dim MyTR_ChequePayD As New TR_ChequePayD

        ' A fresh instance is enough because Select_By_RowID opens its own connection and ignores
        ' the transaction fields.
        Dim MyDt As DataTable = MyTR_ChequePayD.Select_By_RowID(RowID_)

        Dim TR_Fix_ChequePayAction_ID_ As Integer = -1

        If MyDt.Rows.Count > 0 Then
            ' An unreadable or NULL action stays -1. No Case below matches -1, so the document
            ' checks are skipped.
            TR_Fix_ChequePayAction_ID_ = Convert.ToInt32(WelmeviaValidation.GetNumericValue(MyDt.Rows(0)(TR_Fix_ChequePayAction_ID), -1))
            Dim TR_ChequePayH_ID_ As Long = Convert.ToInt64(WelmeviaValidation.GetNumericValue(MyDt.Rows(0)(TR_ChequePayH_ID), -1))
        Else
            ' The row does not exist. The message is set and control jumps to the exit with BlnRet
            ' still False.
            ERP_Common.PublicVariables.Err_.ErrDesc = "عملیات انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
            GoTo Loop1
        End If

        '-------------------------------------------------------------------------------------------------------------------------------------------------------------------------
        '---Check TR_ChequeBook.BN_AccountTransaction_ID
        '-------------------------------------------------------------------------------------------------------------------------------------------------------------------------
        If Get_BN_AccountTransaction_ID(RowID_) <> -1 Then
            ' Any value other than -1 means the header is linked to a banking transaction, and
            ' editing is refused.
            ERP_Common.PublicVariables.Err_.ErrDesc = "برگه انتخاب شده بصورت اتوماتیک از طریق سیستم بانکداری تولید شده است، امکان ویرایش وجود ندارد"
            GoTo Loop1
        End If

        Dim MyAC_DocD As New ERP_DatabaseLayer.Accounting.AC_DocD
        Dim MyAC_DocH As New ERP_DatabaseLayer.Accounting.AC_DocH
        Dim MyAC_DocH_ID_ As Long = -1

        ' Each action that produces an automatic document maps to its AC_Fix_AutoDoc type.
        ' Get_AC_DocH_ID is asked for the document header created for this RowID under that type.
        Select Case TR_Fix_ChequePayAction_ID_

            ' These two actions share the Cheque_Register document type, matching the DD1 join in
            ' Select_All.
            Case CInt(Enums.TR_Fix_ChequePayAction.Register), CInt(Enums.TR_Fix_ChequePayAction.Remove_chequeAfterActionTransfer)
                '-------------------------------------------------------------------------------------------------------------------------------------------------------------------------
                '---کنترل تولید سند حسابداری ثبت مستقیم،ثبت انتقال درون شعبه ای
                '-------------------------------------------------------------------------------------------------------------------------------------------------------------------------
                MyAC_DocH_ID_ = MyAC_DocD.Get_AC_DocH_ID(Enums.AC_Fix_AutoDoc.Cheque_Register, RowID_)

            Case CInt(Enums.TR_Fix_ChequePayAction.RegisterRemove)
                '-------------------------------------------------------------------------------------------------------------------------------------------------------------------------
                '---کنترل تولید سند حسابداری ثبت بازتاب
                '-------------------------------------------------------------------------------------------------------------------------------------------------------------------------
                MyAC_DocH_ID_ = MyAC_DocD.Get_AC_DocH_ID(Enums.AC_Fix_AutoDoc.Cheque_RegisterRemove, RowID_)

            Case CInt(Enums.TR_Fix_ChequePayAction.ChequeReceiver)
                '-------------------------------------------------------------------------------------------------------------------------------------------------------------------------
                '---کنترل تولید سند حسابداری وصول چک
                '-------------------------------------------------------------------------------------------------------------------------------------------------------------------------
                MyAC_DocH_ID_ = MyAC_DocD.Get_AC_DocH_ID(Enums.AC_Fix_AutoDoc.Cheque_ChequeReceiver, RowID_)

            Case CInt(Enums.TR_Fix_ChequePayAction.ChequeReceiverRemove)
                '-------------------------------------------------------------------------------------------------------------------------------------------------------------------------
                '---کنترل تولید سند حسابداری ابطال وضعیت وصول چک
                '-------------------------------------------------------------------------------------------------------------------------------------------------------------------------
                MyAC_DocH_ID_ = MyAC_DocD.Get_AC_DocH_ID(Enums.AC_Fix_AutoDoc.Cheque_ChequeReceiverRemove, RowID_)

            ' This action creates no automatic document, so MyAC_DocH_ID_ stays -1 and the edit is
            ' allowed without the lock and year checks.
            Case CInt(Enums.TR_Fix_ChequePayAction.PayChequeToOtherPerson)
                'Do nothing

        End Select

        ' Any result other than -1 is treated as an existing document that must still be open for
        ' change.
        If MyAC_DocH_ID_ <> -1 Then
            '-------------------------------------------------------------------------------------------------------------------------------------------------------------------------
            '---کنترل قفل نبودن سند حسابداری اتوماتیک 
            '-------------------------------------------------------------------------------------------------------------------------------------------------------------------------
            Dim AC_FinancialYear_ID_ As Long = -1

            ' If the document header cannot be read, AC_FinancialYear_ID_ stays -1. The year check
            ' below then fails unless the current financial year's RowID is itself -1.
            Dim MyDtAC_DocH As DataTable = MyAC_DocH.Select_By_RowID(MyAC_DocH_ID_)
            If MyDtAC_DocH.Rows.Count > 0 Then
                AC_FinancialYear_ID_ = Convert.ToInt64(WelmeviaValidation.GetNumericValue(MyDtAC_DocH.Rows(0)("AC_FinancialYear_ID"), -1))
            End If

            ' The lock test comes before the year test. A locked document reports the lock message
            ' even when it also belongs to another year.
            If General.Functions.IsLocked(ERP_Common.Enums.GN_Fix_LockedRecordsType.AC_DocH, MyAC_DocH_ID_, False) Then
                ERP_Common.PublicVariables.Err_.ErrDesc = "سند حسابداری انتخاب شده در دست ویرایش می باشد، امکان ادامه عملیات بر روی این سند وجود ندارد"
                GoTo Loop1
            End If

            ' The document must belong to the financial year selected in the session. For example,
            ' a document from year 3 blocks editing while the session works in year 4.
            If AC_FinancialYear_ID_ <> ERP_Common.PublicVariables.CurrentFinancialYearInfo_.RowID Then
                ERP_Common.PublicVariables.Err_.ErrDesc = "سند انتخاب شده مربوط به دوره مالی جاری نمی باشد، امکان ویرایش وجود ندارد"
                GoTo Loop1
            End If

        End If

        '----------------------------------------------------------------------------------------------------------------------------------------------
        BlnRet = True

' Every failed check jumps here with BlnRet False. Falling through after all checks arrives with
' BlnRet True.
Loop1:

        ' MsgErr displays the text left in Err_ by whichever check failed. Callers passing False
        ' must read Err_ themselves.
        If Not BlnRet And IsShowErrMsg_ Then
            ERP_Common.PublicVariables.Err_.MsgErr()
        End If

        Return BlnRet

    End Function

#End Region

End Class


End Namespace
