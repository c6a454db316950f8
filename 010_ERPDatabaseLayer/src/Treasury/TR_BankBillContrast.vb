Imports WelmeviaLibrary.WelmeviaSQL.SQL_Builder
Imports ERP_Common

Namespace Treasury
    Public Class TR_BankBillContrast
        ''' <summary>
        ''' Prefixed to a method name to fill ErrRutine in the shared error record, so an entry
        ''' reads like the class path followed by "Insert_" or "Select_All_1".
        ''' </summary>
        Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Treasury.TR_BankBillContrast."
        ''' <summary>
        ''' Table name passed to the command builders; the hand-written queries below use the same
        ''' table under the alias A.
        ''' </summary>
        Public Const TableName_ As String = "TR_BankBillContrast"

        ''' <summary>
        ''' Column-name constants. Insert_ and Delete_ pass them to the builders as field names, so
        ''' each must match the table's column name exactly.
        ''' </summary>
        Public Const RowID As String = "RowID"
        Public Const GN_Company_ID As String = "GN_Company_ID"
        ''' <summary>
        ''' Holds the type code that Select_All_2 switches on to decide which linked document row
        ''' supplies the displayed RowID, date, number and total.
        ''' </summary>
        Public Const TR_Fix_AffectedInBankType_ID As String = "TR_Fix_AffectedInBankType_ID"
        Public Const TR_BankBill_ID As String = "TR_BankBill_ID"
        Public Const TR_BankTransaction_ID As String = "TR_BankTransaction_ID"
        Public Const TR_Draft_ID As String = "TR_Draft_ID"
        Public Const TR_ChequeRecD_ID As String = "TR_ChequeRecD_ID"
        Public Const TR_BankToBank_ID As String = "TR_BankToBank_ID"
        Public Const TR_ChequePayD_ID As String = "TR_ChequePayD_ID"
        Public Const TR_BankTransaction_2_ID As String = "TR_BankTransaction_2_ID"
        Public Const RowDesc As String = "RowDesc"
        Public Const InsertedBy As String = "InsertedBy"
        Public Const UpdatedBy As String = "UpdatedBy"
        Public Const FDateInsert As String = "FDateInsert"
        Public Const FDateUpdate As String = "FDateUpdate"
        Public Const FTimeInsert As String = "FTimeInsert"
        Public Const FTimeUpdate As String = "FTimeUpdate"

        ''' <summary>
        ''' Insert_ writes none of these four columns, nor RowDesc or the update audit columns
        ''' above. Any values they hold are set outside this class.
        ''' </summary>
        Public Const InsertServerDateTime As String = "InsertServerDateTime"
        Public Const UpdateServerDateTime As String = "UpdateServerDateTime"
        Public Const RowUpdateVersion As String = "RowUpdateVersion"
        Public Const UniqueIdentifierValue As String = "UniqueIdentifierValue"

        ''' <summary>
        ''' Used only by Insert_ and Delete_, so their writes commit or roll back with the caller's
        ''' work. The Select methods ignore both fields and open their own connection.
        ''' </summary>
        Private Transaction_ As SqlClient.SqlTransaction
        Private Connection_ As SqlClient.SqlConnection

        Public Property Transaction As SqlClient.SqlTransaction
            Get
                Return Transaction_
            End Get
            Set(ByVal value As SqlClient.SqlTransaction)
                Transaction_ = value
            End Set
        End Property

        Public Property Connection As SqlClient.SqlConnection
            Get
                Return Connection_
            End Get
            Set(ByVal value As SqlClient.SqlConnection)
                Connection_ = value
            End Set
        End Property

        ''' <summary>
        ''' Use this constructor when the caller already holds an open connection and a transaction
        ''' on it. This object never opens, commits or closes either one.
        ''' </summary>
        Public Sub New(ByVal _Transaction As SqlClient.SqlTransaction, ByVal _Connection As SqlClient.SqlConnection)
            Transaction_ = _Transaction
            Connection_ = _Connection
        End Sub

        ''' <summary>
        ''' After this constructor, Insert_ and Delete_ have no connection until Connection is set,
        ''' and Transaction too if one is active. Executing before that fails, the failure is
        ''' recorded in Err_, and False is returned.
        ''' </summary>
        Public Sub New()
        End Sub

        ''' <summary>
        ''' Writes one link row between a bank bill and the treasury document it is matched with.
        ''' Each document ID accepts -1 to mean none. Returns True only when a row was inserted. Any
        ''' exception is recorded in PublicVariables.Err_ and swallowed, so callers must check the
        ''' result rather than wait for a throw.
        ''' </summary>
        Public Function Insert_(ByVal TR_Fix_AffectedInBankType_ID_ As Enums.TR_Fix_AffectedInBankType, _
                                ByVal TR_BankBill_ID_ As Long, _
                                ByVal TR_BankTransaction_ID_ As Object, _
                                ByVal TR_Draft_ID_ As Object, _
                                ByVal TR_ChequeRecD_ID_ As Object, _
                                ByVal TR_BankToBank_ID_ As Object, _
                                ByVal TR_ChequePayD_ID_ As Object, _
                                ByVal TR_BankTransaction_2_ID_ As Object, _
                               ByVal UniqueIdentifierValue_ As String) As Boolean
            Dim SQL_Exception_ As SqlClient.SqlException
            Dim General_Exception_ As Exception
            Dim cmd As New SqlClient.SqlCommand
            Dim RetBool As Boolean = False
            Try

                ' A -1 becomes DBNull, so the column is stored as NULL rather than -1. These
                ' parameters are Object so they can hold DBNull afterwards. For example, a draft
                ' link passes TR_Draft_ID_ = 5 and -1 for the other five, leaving only TR_Draft_ID
                ' filled.
                If TR_BankTransaction_ID_ = -1 Then TR_BankTransaction_ID_ = DBNull.Value

                If TR_Draft_ID_ = -1 Then TR_Draft_ID_ = DBNull.Value

                If TR_ChequeRecD_ID_ = -1 Then TR_ChequeRecD_ID_ = DBNull.Value

                If TR_BankToBank_ID_ = -1 Then TR_BankToBank_ID_ = DBNull.Value

                If TR_ChequePayD_ID_ = -1 Then TR_ChequePayD_ID_ = DBNull.Value

                If TR_BankTransaction_2_ID_ = -1 Then TR_BankTransaction_2_ID_ = DBNull.Value

                ' These values are read at call time from the shared current-company and
                ' current-user records, so both must be set before Insert_ runs.
                Dim InsertedBy_ As Integer = ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID
                Dim UpdatedBy_ As Integer = ERP_Common.PublicVariables.CurrentUserInfo_.RowID
                Dim FDateInsert_ As String = WelmeviaLibrary.FarsiDate.strFarsiDate
                Dim FTimeInsert_ As String = WelmeviaLibrary.Common.Common.MyFormatTime

                ' Names and values are matched by position, so both arrays must keep the same
                ' order and length whenever a column is added or removed.
                Dim FieldsName_Input As Object() = {GN_Company_ID, TR_BankBill_ID, _
                        TR_BankTransaction_ID, TR_Draft_ID, _
                        TR_ChequeRecD_ID, TR_BankToBank_ID, _
                        TR_ChequePayD_ID, TR_BankTransaction_2_ID, _
                        TR_Fix_AffectedInBankType_ID, UniqueIdentifierValue, _
                        InsertedBy, FDateInsert, FTimeInsert}

                ' By position, GN_Company_ID receives InsertedBy_, which holds the current company
                ' RowID. InsertedBy receives UpdatedBy_, which holds the current user RowID. The
                ' variable names do not match the columns they fill.
                Dim FieldsValue_Input As Object() = {InsertedBy_, TR_BankBill_ID_, _
                     TR_BankTransaction_ID_, TR_Draft_ID_, _
                     TR_ChequeRecD_ID_, TR_BankToBank_ID_, _
                     TR_ChequePayD_ID_, TR_BankTransaction_2_ID_, _
                     TR_Fix_AffectedInBankType_ID_, UniqueIdentifierValue_, _
                     UpdatedBy_, FDateInsert_, FTimeInsert_}

                ' Replaces the command created at declaration, so the command disposed in Finally
                ' is the one the builder returned.
                cmd = Build_Insert_Command(TableName_, FieldsName_Input, FieldsValue_Input)

                cmd.Connection = Connection_
                cmd.Transaction = Transaction_

                ' A zero affected-row count leaves RetBool False without writing anything to Err_.
                If cmd.ExecuteNonQuery > 0 Then
                    RetBool = True
                End If

            Catch SQL_Exception_
                With PublicVariables.Err_
                    .ErrDesc = SQL_Exception_.Message
                    ' Stored as a string joining the VB error number and the SqlException's
                    ' HRESULT error code with a slash.
                    .ErrNumber = Err.Number & "/" & SQL_Exception_.ErrorCode
                    .ErrRutine = ClassFullName_ & "Insert_"
                End With
            Catch General_Exception_
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Insert_"
                End With
            Finally
                ' Runs on success and on failure. The connection and transaction stay untouched
                ' for the caller to commit or roll back.
                cmd.Dispose()
            End Try
            Return RetBool
        End Function

        ''' <summary>
        ''' Deletes the row with the given RowID on the caller's connection and transaction. Returns
        ''' False when no row matched or when an exception was recorded in Err_.
        ''' </summary>
        Public Function Delete_(ByVal RowID_ As Long) As Boolean
            Dim SQL_Exception_ As SqlClient.SqlException
            Dim General_Exception_ As Exception
            Dim cmd As New SqlClient.SqlCommand
            Dim RetBool As Boolean = False
            Try

                ' Single-element arrays, so the builder receives exactly one field, RowID, paired
                ' with the value RowID_.
                Dim Fields_ As Object() = {RowID}
                Dim Values_ As Object() = {RowID_}

                cmd = Build_Delete_Command(TableName_, Fields_, Values_)
                cmd.Connection = Connection_
                cmd.Transaction = Transaction_
                If cmd.ExecuteNonQuery > 0 Then
                    RetBool = True
                End If
            Catch SQL_Exception_
                With PublicVariables.Err_
                    .ErrDesc = SQL_Exception_.Message
                    .ErrNumber = Err.Number & "/" & SQL_Exception_.ErrorCode
                    .ErrRutine = ClassFullName_ & "Delete_"
                End With
            Catch General_Exception_
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Delete_"
                End With
            Finally
                cmd.Dispose()
            End Try
            Return RetBool
        End Function

        ''' <summary>
        ''' Reads one row by RowID on a fresh connection built from the shared connection string, so
        ''' it runs outside the caller's transaction. Unlike Insert_ and Delete_, it records errors
        ''' in Err_ and then rethrows them.
        ''' </summary>
        Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable
            Dim SQL_Exception_ As SqlClient.SqlException
            Dim General_Exception_ As Exception
            Dim DS1 As New DataSet
            Dim DA1 As New SqlClient.SqlDataAdapter
            Dim CN1 As New SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
            Dim cmd As New SqlClient.SqlCommand
            Try
                CN1.Open()
                ' The filter text names @RowID, so the parameter added below must keep that exact
                ' name.
                cmd = Build_SelectAll_Command(TableName_, "RowID = @RowID")
                cmd.Connection = CN1
                cmd.Parameters.AddWithValue("@RowID", RowID_)
                DA1.SelectCommand = cmd
                DA1.Fill(DS1)
            Catch SQL_Exception_
                With PublicVariables.Err_
                    .ErrDesc = SQL_Exception_.Message
                    .ErrNumber = Err.Number & "/" & SQL_Exception_.ErrorCode
                    .ErrRutine = ClassFullName_ & "Select_By_RowID"
                End With
                ' Throw rethrows the original exception after Err_ is filled, so callers get both
                ' the shared record and the exception.
                Throw
            Catch General_Exception_
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Select_By_RowID"
                End With
                Throw
            Finally
                cmd.Dispose()
                DA1.Dispose()
                ' The connection is opened inside this method, so it is closed here whether Fill
                ' succeeded or not.
                If CN1.State = ConnectionState.Open Then CN1.Close()
            End Try
            ' Reached only when Fill succeeded, because every failure rethrows. Fill creates table
            ' 0 even when no row matches, so the result is then an empty table.
            Return DS1.Tables(0)
        End Function

        ''' <summary>
        ''' Lists the bank bills linked to one or more treasury documents. An argument of -1 means
        ''' no filter on that column, and Where_ adds further SQL against the result. Runs on its
        ''' own connection under READ UNCOMMITTED, so it can return rows from transactions that have
        ''' not committed yet.
        ''' </summary>
        Public Function Select_All_1(ByVal TR_BankTransaction_ID_ As Long, _
                                     ByVal TR_Draft_ID_ As Long, _
                                     ByVal TR_ChequeRecD_ID_ As Long, _
                                     ByVal TR_BankToBank_ID_ As Long, _
                                     ByVal TR_ChequePayD_ID_ As Long, _
                                     ByVal TR_BankTransaction_2_ID_ As Long, _
                                     ByVal Where_ As String) As DataTable
            Dim SQL_Exception_ As SqlClient.SqlException
            Dim General_Exception_ As Exception
            Dim DS1 As New DataSet
            Dim DA1 As New SqlClient.SqlDataAdapter
            Dim CN1 As New SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
            Dim cmd As New SqlClient.SqlCommand
            Try

                Dim Str_Query As String = ""
                Str_Query += "SELECT A.RowID" & vbCrLf
                Str_Query += ",A.TR_BankBill_ID" & vbCrLf
                Str_Query += ",BB.BillDate" & vbCrLf
                Str_Query += ",BB.FDate" & vbCrLf
                Str_Query += ",BB.BillTime" & vbCrLf
                Str_Query += ",BB.DocNumber" & vbCrLf
                Str_Query += ",BB.BedTot" & vbCrLf
                Str_Query += ",BB.BesTot" & vbCrLf
                Str_Query += ",BB.Remained" & vbCrLf
                Str_Query += ",BB.RowDesc" & vbCrLf

                Str_Query += "FROM TR_BankBillContrast A" & vbCrLf
                ' The LEFT JOIN keeps link rows whose bill is missing; their BB columns come back
                ' NULL.
                Str_Query += "LEFT JOIN TR_BankBill BB ON A.TR_BankBill_ID = BB.RowID" & vbCrLf

                ' Every result is limited to the current company, whose RowID is taken from the
                ' shared company record when the parameters are added.
                Str_Query += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf

                ' Each ID other than -1 adds one AND condition, so several IDs combine. For
                ' example, TR_Draft_ID_ = 5 with TR_ChequeRecD_ID_ = 9 returns only rows linked to
                ' both.
                If TR_BankTransaction_ID_ <> -1 Then Str_Query += "AND (A.TR_BankTransaction_ID = @TR_BankTransaction_ID)" & vbCrLf
                If TR_Draft_ID_ <> -1 Then Str_Query += "AND (A.TR_Draft_ID = @TR_Draft_ID)" & vbCrLf
                If TR_ChequeRecD_ID_ <> -1 Then Str_Query += "AND (A.TR_ChequeRecD_ID = @TR_ChequeRecD_ID)" & vbCrLf
                If TR_BankToBank_ID_ <> -1 Then Str_Query += "AND (A.TR_BankToBank_ID = @TR_BankToBank_ID)" & vbCrLf
                If TR_ChequePayD_ID_ <> -1 Then Str_Query += "AND (A.TR_ChequePayD_ID = @TR_ChequePayD_ID)" & vbCrLf
                If TR_BankTransaction_2_ID_ <> -1 Then Str_Query += "AND (A.TR_BankTransaction_2_ID = @TR_BankTransaction_2_ID)" & vbCrLf

                ' With every ID at -1 there is no document filter. The 1=0 condition then returns
                ' an empty table with the usual columns instead of every bill link of the company.
                If TR_ChequeRecD_ID_ = -1 And _
                    TR_BankTransaction_ID_ = -1 And _
                    TR_BankToBank_ID_ = -1 And _
                    TR_BankTransaction_2_ID_ = -1 And _
                    TR_ChequePayD_ID_ = -1 And _
                    TR_Draft_ID_ = -1 Then
                    Str_Query += "AND (1=0)" & vbCrLf
                End If
                Str_Query += vbCrLf

                Dim Str_Where As String = ""

                ' The isolation level is set for this connection only. It lets the query read
                ' uncommitted rows instead of waiting on locks held by other transactions.
                Str_Where += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                Str_Where += "SELECT * FROM " & vbCrLf
                ' Wrapping the query in the derived table Q lets Where_ refer to output columns by
                ' name, e.g. "AND BedTot > 0". Where_ is appended as text after WHERE (1=1), so it
                ' must be empty or start with AND.
                Str_Where += "(" & Str_Query & ")Q" & vbCrLf
                Str_Where += "WHERE (1=1) " & vbCrLf
                Str_Where += Where_ & vbCrLf
                Str_Where += vbCrLf

                CN1.Open()

                cmd.Connection = CN1
                cmd.CommandType = CommandType.Text
                cmd.CommandText = Str_Where

                With cmd
                    ' All six ID parameters are added even when their condition was skipped. SQL
                    ' Server accepts parameters the text never references, so those -1 values have
                    ' no effect.
                    .Parameters.AddWithValue("@GN_Company_ID", ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID)

                    .Parameters.AddWithValue("@TR_BankTransaction_ID", TR_BankTransaction_ID_)
                    .Parameters.AddWithValue("@TR_Draft_ID", TR_Draft_ID_)
                    .Parameters.AddWithValue("@TR_ChequeRecD_ID", TR_ChequeRecD_ID_)
                    .Parameters.AddWithValue("@TR_BankToBank_ID", TR_BankToBank_ID_)
                    .Parameters.AddWithValue("@TR_ChequePayD_ID", TR_ChequePayD_ID_)
                    .Parameters.AddWithValue("@TR_BankTransaction_2_ID", TR_BankTransaction_2_ID_)

                End With

                DA1.SelectCommand = cmd
                ' Fill runs the whole batch. The SET statement returns no rows, so table 0 holds
                ' the SELECT's result.
                DA1.Fill(DS1)
            Catch SQL_Exception_
                With PublicVariables.Err_
                    .ErrDesc = SQL_Exception_.Message
                    .ErrNumber = Err.Number & "/" & SQL_Exception_.ErrorCode
                    .ErrRutine = ClassFullName_ & "Select_All_1"
                End With
                Throw
            Catch General_Exception_
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Select_All_1"
                End With
                Throw
            Finally
                cmd.Dispose()
                DA1.Dispose()
                If CN1.State = ConnectionState.Open Then CN1.Close()
            End Try
            Return DS1.Tables(0)
        End Function


        ''' <summary>
        ''' Lists every treasury document linked to one bank bill for the current company. For each
        ''' link it resolves a RowID, date, document number and total from whichever document table
        ''' the type code points to. It shares Select_All_1's own connection, READ UNCOMMITTED
        ''' isolation and Where_ handling.
        ''' </summary>
        Public Function Select_All_2(ByVal TR_BankBill_ID_ As Long, _
                                    ByVal Where_ As String) As DataTable
            Dim SQL_Exception_ As SqlClient.SqlException
            Dim General_Exception_ As Exception
            Dim DS1 As New DataSet
            Dim DA1 As New SqlClient.SqlDataAdapter
            Dim CN1 As New SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
            Dim cmd As New SqlClient.SqlCommand
            Try

                Dim Str_Query As String = ""
                Str_Query += "SELECT A.RowID" & vbCrLf
                Str_Query += ",A.TR_BankBill_ID" & vbCrLf
                Str_Query += ",A.TR_BankTransaction_ID" & vbCrLf
                Str_Query += ",A.TR_Draft_ID" & vbCrLf
                Str_Query += ",A.TR_ChequeRecD_ID" & vbCrLf
                Str_Query += ",A.TR_BankToBank_ID" & vbCrLf
                Str_Query += ",A.TR_ChequePayD_ID" & vbCrLf
                Str_Query += ",A.TR_BankTransaction_2_ID" & vbCrLf
                Str_Query += ",A.TR_Fix_AffectedInBankType_ID" & vbCrLf
                ' Category and type captions come through the type table, so a type code with no
                ' row there yields NULL captions.
                Str_Query += ",AIBC.Caption AS TR_Fix_AffectedInBankCategory_ID_N" & vbCrLf
                Str_Query += ",AIBT.Caption AS TR_Fix_AffectedInBankType_N" & vbCrLf
                ' Each of the four CASE columns lists the same nine type codes, and a code missing
                ' from one returns NULL in that column. A new type therefore has to be added to
                ' all four together. For example, code 203 takes RowID, FDate and Tot from CPD and
                ' its number from CBP.
                Str_Query += ",CASE " & vbCrLf
                Str_Query += vbTab & "WHEN A.TR_Fix_AffectedInBankType_ID = 100 THEN BT.RowID" & vbCrLf
                Str_Query += vbTab & "WHEN A.TR_Fix_AffectedInBankType_ID = 101 THEN BT_2.RowID" & vbCrLf
                Str_Query += vbTab & "WHEN A.TR_Fix_AffectedInBankType_ID = 102 THEN CRD.RowID" & vbCrLf
                Str_Query += vbTab & "WHEN A.TR_Fix_AffectedInBankType_ID = 103 THEN BTB.RowID" & vbCrLf
                Str_Query += vbTab & "WHEN A.TR_Fix_AffectedInBankType_ID = 104 THEN D.RowID" & vbCrLf
                Str_Query += vbTab & "WHEN A.TR_Fix_AffectedInBankType_ID = 200 THEN BT.RowID" & vbCrLf
                Str_Query += vbTab & "WHEN A.TR_Fix_AffectedInBankType_ID = 201 THEN BTB.RowID" & vbCrLf
                Str_Query += vbTab & "WHEN A.TR_Fix_AffectedInBankType_ID = 202 THEN BT_2.RowID" & vbCrLf
                Str_Query += vbTab & "WHEN A.TR_Fix_AffectedInBankType_ID = 203 THEN CPD.RowID" & vbCrLf
                Str_Query += "END AS RowID_Khazane" & vbCrLf
                Str_Query += ",CASE " & vbCrLf
                Str_Query += vbTab & "WHEN A.TR_Fix_AffectedInBankType_ID = 100 THEN BT.FDate" & vbCrLf
                Str_Query += vbTab & "WHEN A.TR_Fix_AffectedInBankType_ID = 101 THEN BT_2.FDate" & vbCrLf
                Str_Query += vbTab & "WHEN A.TR_Fix_AffectedInBankType_ID = 102 THEN CRD.FDate" & vbCrLf
                Str_Query += vbTab & "WHEN A.TR_Fix_AffectedInBankType_ID = 103 THEN BTB.FDate" & vbCrLf
                ' Drafts keep their date in FDate1, so code 104 reads that column instead of
                ' FDate.
                Str_Query += vbTab & "WHEN A.TR_Fix_AffectedInBankType_ID = 104 THEN D.FDate1" & vbCrLf
                Str_Query += vbTab & "WHEN A.TR_Fix_AffectedInBankType_ID = 200 THEN BT.FDate" & vbCrLf
                Str_Query += vbTab & "WHEN A.TR_Fix_AffectedInBankType_ID = 201 THEN BTB.FDate" & vbCrLf
                Str_Query += vbTab & "WHEN A.TR_Fix_AffectedInBankType_ID = 202 THEN BT_2.FDate" & vbCrLf
                Str_Query += vbTab & "WHEN A.TR_Fix_AffectedInBankType_ID = 203 THEN CPD.FDate" & vbCrLf
                Str_Query += "END AS FDate" & vbCrLf
                Str_Query += ",CASE " & vbCrLf
                Str_Query += vbTab & "WHEN A.TR_Fix_AffectedInBankType_ID = 100 THEN BT.FishNo" & vbCrLf
                Str_Query += vbTab & "WHEN A.TR_Fix_AffectedInBankType_ID = 101 THEN BT_2.FishNo" & vbCrLf
                ' Received cheques take their number, and their total below, from the header CRH.
                ' Their RowID and date above come from the detail row CRD.
                Str_Query += vbTab & "WHEN A.TR_Fix_AffectedInBankType_ID = 102 THEN CRH.Serial" & vbCrLf
                Str_Query += vbTab & "WHEN A.TR_Fix_AffectedInBankType_ID = 103 THEN BTB.DocNo" & vbCrLf
                Str_Query += vbTab & "WHEN A.TR_Fix_AffectedInBankType_ID = 104 THEN D.Serial" & vbCrLf
                Str_Query += vbTab & "WHEN A.TR_Fix_AffectedInBankType_ID = 200 THEN BT.FishNo" & vbCrLf
                Str_Query += vbTab & "WHEN A.TR_Fix_AffectedInBankType_ID = 201 THEN BTB.DocNo" & vbCrLf
                Str_Query += vbTab & "WHEN A.TR_Fix_AffectedInBankType_ID = 202 THEN BT_2.FishNo" & vbCrLf
                ' Paid cheques get their number by following CPD to its header CPH and then to the
                ' cheque-book page CBP.
                Str_Query += vbTab & "WHEN A.TR_Fix_AffectedInBankType_ID = 203 THEN CBP.Serial" & vbCrLf
                Str_Query += "END AS DocumentNumber" & vbCrLf
                Str_Query += ",CASE " & vbCrLf
                Str_Query += vbTab & "WHEN A.TR_Fix_AffectedInBankType_ID = 100 THEN BT.Tot" & vbCrLf
                Str_Query += vbTab & "WHEN A.TR_Fix_AffectedInBankType_ID = 101 THEN BT_2.Tot" & vbCrLf
                Str_Query += vbTab & "WHEN A.TR_Fix_AffectedInBankType_ID = 102 THEN CRH.Tot" & vbCrLf
                Str_Query += vbTab & "WHEN A.TR_Fix_AffectedInBankType_ID = 103 THEN BTB.Tot" & vbCrLf
                Str_Query += vbTab & "WHEN A.TR_Fix_AffectedInBankType_ID = 104 THEN D.Tot" & vbCrLf
                Str_Query += vbTab & "WHEN A.TR_Fix_AffectedInBankType_ID = 200 THEN BT.Tot" & vbCrLf
                Str_Query += vbTab & "WHEN A.TR_Fix_AffectedInBankType_ID = 201 THEN BTB.Tot" & vbCrLf
                Str_Query += vbTab & "WHEN A.TR_Fix_AffectedInBankType_ID = 202 THEN BT_2.Tot" & vbCrLf
                Str_Query += vbTab & "WHEN A.TR_Fix_AffectedInBankType_ID = 203 THEN CPD.Tot" & vbCrLf
                Str_Query += "END AS Tot" & vbCrLf
                Str_Query += "FROM TR_BankBillContrast A" & vbCrLf
                Str_Query += "LEFT JOIN TR_Fix_AffectedInBankType AIBT ON A.TR_Fix_AffectedInBankType_ID = AIBT.RowID" & vbCrLf
                Str_Query += "LEFT JOIN TR_Fix_AffectedInBankCategory AIBC ON AIBT.TR_Fix_AffectedInBankCategory_ID = AIBC.RowID" & vbCrLf
                ' Every document table is joined with LEFT JOIN, so a link row is kept even though
                ' most of its document IDs are NULL. The unused joins just return NULL columns.
                Str_Query += "LEFT JOIN TR_BankTransaction BT ON A.TR_BankTransaction_ID = BT.RowID" & vbCrLf
                Str_Query += "LEFT JOIN TR_Draft D ON A.TR_Draft_ID = D.RowID" & vbCrLf
                Str_Query += "LEFT JOIN TR_ChequeRecD CRD ON A.TR_ChequeRecD_ID = CRD.RowID" & vbCrLf
                Str_Query += "LEFT JOIN TR_ChequeRecH CRH ON CRD.TR_ChequeRecH_ID = CRH.RowID" & vbCrLf
                Str_Query += "LEFT JOIN TR_BankToBank BTB ON A.TR_BankToBank_ID = BTB.RowID" & vbCrLf
                Str_Query += "LEFT JOIN TR_ChequePayD CPD ON A.TR_ChequePayD_ID = CPD.RowID" & vbCrLf
                Str_Query += "LEFT JOIN TR_ChequePayH CPH ON CPD.TR_ChequePayH_ID = CPH.RowID" & vbCrLf
                Str_Query += "LEFT JOIN TR_ChequeBookPage CBP ON CPH.TR_ChequeBookPage_ID = CBP.RowID" & vbCrLf
                Str_Query += "LEFT JOIN TR_BankTransaction_2 BT_2 ON A.TR_BankTransaction_2_ID = BT_2.RowID" & vbCrLf
                Str_Query += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf

                ' There is no -1 shortcut here, unlike Select_All_1, so TR_BankBill_ID_ is always
                ' compared exactly as given.
                Str_Query += "AND (A.TR_BankBill_ID = @TR_BankBill_ID)" & vbCrLf
                Str_Query += vbCrLf

                Dim Str_Where As String = ""

                Str_Where += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                Str_Where += "SELECT * FROM " & vbCrLf
                Str_Where += "(" & Str_Query & ")Q" & vbCrLf
                Str_Where += "WHERE (1=1) " & vbCrLf
                Str_Where += Where_ & vbCrLf
                Str_Where += vbCrLf

                CN1.Open()

                cmd.Connection = CN1
                cmd.CommandType = CommandType.Text
                cmd.CommandText = Str_Where

                With cmd
                    .Parameters.AddWithValue("@GN_Company_ID", ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID)

                    .Parameters.AddWithValue("@TR_BankBill_ID", TR_BankBill_ID_)

                End With

                DA1.SelectCommand = cmd
                DA1.Fill(DS1)
            Catch SQL_Exception_
                With PublicVariables.Err_
                    .ErrDesc = SQL_Exception_.Message
                    .ErrNumber = Err.Number & "/" & SQL_Exception_.ErrorCode
                    .ErrRutine = ClassFullName_ & "Select_All_2"
                End With
                Throw
            Catch General_Exception_
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Select_All_2"
                End With
                Throw
            Finally
                cmd.Dispose()
                DA1.Dispose()
                If CN1.State = ConnectionState.Open Then CN1.Close()
            End Try
            Return DS1.Tables(0)
        End Function

    End Class

End Namespace
