Imports System.Data
Imports System.Data.SqlClient
Imports WelmeviaLibrary.Common.Common
Imports WelmeviaLibrary.WelmeviaValidation.Validating
Imports WelmeviaLibrary.WelmeviaSQL
Imports WelmeviaLibrary.FarsiDate
Imports ERP_Common.PublicVariables


Namespace Treasury
''' <summary>
''' Data access for the TR_POSTransaction table. Insert_, Update_ and Delete_ run on the caller's
''' Connection_ and Transaction_, and report failure by filling Err_ and returning False. The read
''' methods open their own connection from CnString, and most of them fill Err_ and then rethrow.
''' CanEdit and CanDelete build on the reads to refuse changes to missing rows and to rows that
''' carry a BN_AccountTransaction_ID link.
''' </summary>
Public Class TR_POSTransaction

    ''' <summary>
    ''' Prefix joined with a method name to fill Err_.ErrRutine, for example
    ''' "ERP_DatabaseLayer.Treasury.TR_POSTransaction.Insert_".
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Treasury.TR_POSTransaction."
    Public Const [TableName_] As String = "TR_POSTransaction"

    ''' <summary>
    ''' Each column-name constant serves two purposes: it is a column name passed to SQL_Builder,
    ''' and it is the key used to read a DataRow. Renaming a column therefore means changing the
    ''' constant's value.
    ''' </summary>
    Public Const [RowID] As String = "RowID"
    Public Const [GN_Company_ID] As String = "GN_Company_ID"
    Public Const [TR_BankAccountPOS_ID] As String = "TR_BankAccountPOS_ID"
    Public Const [GN_Person_ID] As String = "GN_Person_ID"
    Public Const [TR_RecPayH_ID] As String = "TR_RecPayH_ID"
    Public Const [Tot] As String = "Tot"
    Public Const [FDate] As String = "FDate"
    Public Const [Babat] As String = "Babat"
    Public Const [CardBankName] As String = "CardBankName"
    Public Const [CardNo] As String = "CardNo"
    Public Const [CardOwnerName] As String = "CardOwnerName"
    Public Const [BN_AccountTransaction_ID] As String = "BN_AccountTransaction_ID"

    ''' <summary>
    ''' Insert_ writes InsertedBy, FDateInsert and FTimeInsert. Update_ writes UpdatedBy,
    ''' FDateUpdate, FTimeUpdate and UpdateServerDateTime, and bumps RowUpdateVersion. This class
    ''' never sets InsertServerDateTime or the starting RowUpdateVersion.
    ''' </summary>
    Public Const [RowDesc] As String = "RowDesc"
    Public Const [InsertedBy] As String = "InsertedBy"
    Public Const [UpdatedBy] As String = "UpdatedBy"
    Public Const [FDateInsert] As String = "FDateInsert"
    Public Const [FDateUpdate] As String = "FDateUpdate"
    Public Const [FTimeInsert] As String = "FTimeInsert"
    Public Const [FTimeUpdate] As String = "FTimeUpdate"
    Public Const [InsertServerDateTime] As String = "InsertServerDateTime"
    Public Const [UpdateServerDateTime] As String = "UpdateServerDateTime"
    Public Const [RowUpdateVersion] As String = "RowUpdateVersion"
    Public Const [UniqueIdentifierValue] As String = "UniqueIdentifierValue"


    ''' <summary>
    ''' Only Insert_, Update_ and Delete_ use these two fields; the select methods ignore them.
    ''' </summary>
    Private Transaction_ As SqlTransaction
    Private Connection_ As SqlConnection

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

    ''' <summary>
    ''' Use this constructor, or set both properties, before any CRUD call. The transaction must
    ''' belong to the given connection, because ADO.NET refuses to execute a command whose
    ''' Transaction comes from a different connection.
    ''' </summary>
    Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
        Transaction_ = _Transaction
        Connection_ = _Connection

    End Sub

    ''' <summary>
    ''' Leaves Connection_ and Transaction_ as Nothing. That is enough for the select and Can*
    ''' methods, but not for the CRUD methods until both properties are set.
    ''' </summary>
    Public Sub New()

    End Sub

#Region "CRUD"

    ''' <summary>
    ''' Returns True when at least one row was inserted. GN_Company_ID and InsertedBy come from the
    ''' current company and user, not from parameters. The insert date and time are taken on the
    ''' client through strFarsiDate and MyFormatTime. TR_RecPayH_ID_ and BN_AccountTransaction_ID_
    ''' are typed Object so that they can carry DBNull.
    ''' </summary>
    Public Function Insert_(ByVal GN_Person_ID_ As Int64, ByVal TR_BankAccountPOS_ID_ As Int64, ByVal Tot_ As Decimal, ByVal Babat_ As String _
, ByVal FDate_ As String, ByVal CardBankName_ As String, ByVal CardNo_ As String, ByVal CardOwnerName_ As String _
, ByVal RowDesc_ As String, ByVal TR_RecPayH_ID_ As Object, ByVal BN_AccountTransaction_ID_ As Object, ByVal UniqueIdentifierValue_ As String) As Boolean

        Dim I_ As Boolean = False
        Dim cm_ As New SqlClient.SqlCommand

        Try


            ' If Is -1 ... Let Them to be DbNull
            If TR_RecPayH_ID_ = -1 Then TR_RecPayH_ID_ = DBNull.Value
            ' Passing -1 for both links stores NULL. Get_TR_RecPayH and
            ' Get_BN_AccountTransaction_ID later turn NULL back into -1, so on both sides -1 means
            ' "no link".
            If BN_AccountTransaction_ID_ = -1 Then BN_AccountTransaction_ID_ = DBNull.Value


            ' CInt narrows the RowIDs. An id outside the Int32 range raises an OverflowException;
            ' the general Catch records it and the method returns False.
            Dim CompanyID As Integer = CInt(CurrentCompanyInfo_.RowID)
            Dim CurrentUserID As Integer = CInt(CurrentUserInfo_.RowID)

            Dim InsertDate_ As String = strFarsiDate
            Dim InsertTime_ As String = MyFormatTime()

            ' CN and CV are matched by position: 16 names against 16 values in the same order.
            ' Adding a column means inserting its name and its value at the same index in both
            ' arrays.
            Dim CN As Object() = {GN_Company_ID, GN_Person_ID, TR_BankAccountPOS_ID, Tot, Babat _
                                  , FDate, CardBankName, CardNo, CardOwnerName _
                                  , RowDesc, UniqueIdentifierValue, TR_RecPayH_ID _
                                  , BN_AccountTransaction_ID, InsertedBy, FDateInsert, FTimeInsert}

            Dim CV As Object() = {CompanyID, GN_Person_ID_, TR_BankAccountPOS_ID_, Tot_, Babat_ _
                                  , FDate_, CardBankName_, CardNo_, CardOwnerName_ _
                                  , RowDesc_, UniqueIdentifierValue_, TR_RecPayH_ID_ _
                                  , BN_AccountTransaction_ID_, CurrentUserID, InsertDate_, InsertTime_}

            cm_ = SQL_Builder.Build_Insert_Command(TableName_, CN, CV)

            ' The command joins the caller's transaction, so the insert commits or rolls back
            ' together with the caller's other work.
            cm_.Connection = Connection_
            cm_.Transaction = Transaction_

            Dim RC As Integer = cm_.ExecuteNonQuery
            If RC > 0 Then I_ = True


        Catch Sq_Exp As SqlException
            ' Errors are not rethrown. Err_ receives the message, the VB Err number joined with
            ' the SQL ErrorCode by "/", and the routine name, while the caller sees only False.
            Err_.ErrDesc = Sq_Exp.Message
            Err_.ErrNumber = Err.Number & "/" & Sq_Exp.ErrorCode
            Err_.ErrRutine = (ClassFullName_ & "Insert_")

        Catch Exp As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = (ClassFullName_ & "Insert_")

        Finally

            ' The command is disposed on every path. The connection stays open because it belongs
            ' to the caller.
            cm_.Dispose()

        End Try

        Return I_

    End Function

    ''' <summary>
    ''' Changes the editable fields of the row matching RowID_ and returns True if a row matched.
    ''' GN_Company_ID, TR_RecPayH_ID, BN_AccountTransaction_ID, UniqueIdentifierValue and the insert
    ''' audit columns are not in the column list, so they keep the values Insert_ wrote.
    ''' </summary>
    Public Function Update_(ByVal RowID_ As Int64, ByVal GN_Person_ID_ As Int64, ByVal TR_BankAccountPOS_ID_ As Int64, ByVal Tot_ As Decimal, ByVal Babat_ As String _
                            , ByVal FDate_ As String, ByVal CardBankName_ As String, ByVal CardNo_ As String, ByVal CardOwnerName_ As String _
                            , ByVal RowDesc_ As String) As Boolean

        Dim U_ As Boolean = False
        Dim cm_ As New SqlClient.SqlCommand

        Try

            Dim CurrentUserID As Integer = CInt(CurrentUserInfo_.RowID)

            Dim UpdateDate_ As String = strFarsiDate
            Dim UpdateTime_ As String = MyFormatTime()

            ' These two values are text tagged with the <<Sql_Keyword>> prefix rather than data:
            ' the server's GETDATE() and the current RowUpdateVersion plus one (a row at version 3
            ' would become 4). Their effect depends on how SQL_Builder handles that prefix.
            Dim updateserver_datetime As String = "<<Sql_Keyword>> GETDATE() "
            Dim updaterowversion As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "


            ' Same positional pairing as in Insert_, here with 14 names against 14 values.
            Dim cn As Object() = {GN_Person_ID, TR_BankAccountPOS_ID, Tot, Babat _
                                  , FDate, CardBankName, CardNo, CardOwnerName _
                                  , RowDesc, UpdatedBy, FDateUpdate, FTimeUpdate _
                                  , UpdateServerDateTime, RowUpdateVersion}

            Dim cv As Object() = {GN_Person_ID_, TR_BankAccountPOS_ID_, Tot_, Babat_ _
                                  , FDate_, CardBankName_, CardNo_, CardOwnerName_ _
                                  , RowDesc_, CurrentUserID, UpdateDate_, UpdateTime_ _
                                  , updateserver_datetime, updaterowversion}

            ' The WHERE text refers to @RowID, which is not among the built values. The parameter
            ' is therefore added separately just below, and the command would fail at execution
            ' without it.
            cm_ = SQL_Builder.Build_Update_Command(TableName_, cn, cv, "(RowID = @RowID)")
            cm_.Connection = Connection_
            cm_.Transaction = Transaction_

            cm_.Parameters.AddWithValue("@RowID", RowID_)

            Dim RC As Int32 = cm_.ExecuteNonQuery
            If RC > 0 Then U_ = True

        Catch Sq_Exp As SqlException
            Err_.ErrDesc = Sq_Exp.Message
            Err_.ErrNumber = Err.Number & "/" & Sq_Exp.ErrorCode
            Err_.ErrRutine = (ClassFullName_ & "Update_")

        Catch Exp As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = (ClassFullName_ & "Update_")

        Finally

            cm_.Dispose()

        End Try

        Return U_

    End Function

    ''' <summary>
    ''' Deletes the row whose RowID equals RowID_ by passing RowID as the only name/value pair.
    ''' Returns True if a row was removed, and False on no match or on error, with details in Err_.
    ''' It does not run CanDelete itself.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Int64) As Boolean

        Dim D_ As Boolean = False
        Dim cm_ As New SqlCommand

        Try

            Dim cn As Object() = {RowID}
            Dim cv As Object() = {RowID_}

            cm_ = SQL_Builder.Build_Delete_Command(TableName_, cn, cv)
            cm_.Connection = Connection_
            cm_.Transaction = Transaction_

            Dim RC As Int32 = cm_.ExecuteNonQuery
            If RC > 0 Then D_ = True

        Catch Sq_Exp As SqlException
            Err_.ErrDesc = Sq_Exp.Message
            Err_.ErrNumber = Err.Number & "/" & Sq_Exp.ErrorCode
            Err_.ErrRutine = (ClassFullName_ & "Delete_")

        Catch Exp As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = (ClassFullName_ & "Delete_")


        Finally
            cm_.Dispose()

        End Try

        Return D_

    End Function

#End Region


#Region "Main_Select"

    ''' <summary>
    ''' Reads every column of one row on a fresh connection, independent of Transaction_, and
    ''' returns an empty table when nothing matches. The match is on RowID alone, not on the current
    ''' company. Errors are recorded in Err_ and then rethrown, so callers such as CanEdit must
    ''' expect exceptions.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Int64) As DataTable

        Dim DT_ As New DataSet
        Dim DA_ As New SqlDataAdapter
        Dim CN_ As New SqlConnection(CnString)
        Dim CM_ As New SqlCommand

        Try

            CN_.Open()
            CM_ = SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
            CM_.Connection = CN_
            CM_.Parameters.AddWithValue("@RowID", RowID_)

            DA_.SelectCommand = CM_
            DA_.Fill(DT_)

        Catch Sq_Exp As SqlException
            Err_.ErrDesc = Sq_Exp.Message
            Err_.ErrNumber = Err.Number & "/" & Sq_Exp.ErrorCode
            Err_.ErrRutine = (ClassFullName_ & "Select_By_RowID")
            Throw

        Catch Exp As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = (ClassFullName_ & "Select_By_RowID")
            Throw

        Finally
            CM_.Dispose()
            DA_.Dispose()
            ' Checking the state before closing also covers the case where Open itself failed.
            If CN_.State = ConnectionState.Open Then CN_.Close()

        End Try

        Return (DT_.Tables(0))

    End Function

    ''' <summary>
    ''' Lists the current company's rows whose FDate lies between FDate1_ and FDate2_ inclusive.
    ''' Each row is joined with names and codes from TR_BankAccountPOS, its TR_BankAccount,
    ''' GN_Person, the linked TR_RecPayH and the inserting and updating users. A negative
    ''' TR_BankAccountPOS_ID_ or GN_Person_ID_ drops that filter; for example, (-1, 12, ...) filters
    ''' by person 12 only.
    ''' </summary>
    Public Function Select_All(ByVal TR_BankAccountPOS_ID_ As Int64, ByVal GN_Person_ID_ As Int64, ByVal FDate1_ As String, ByVal FDate2_ As String _
                               , ByVal Where_ As String) As DataTable
        Dim DT_ As New DataSet
        Dim DA_ As New SqlDataAdapter
        Dim CN_ As New SqlConnection(CnString)
        Dim CM_ As New SqlCommand

        Try

            Dim SqlStr As String = ""
            SqlStr &= "SELECT A.*" & vbCrLf
            SqlStr &= ",BAP.RowName AS TR_BankAccountPOS_ID_N" & vbCrLf
            SqlStr &= ",BA.RowCode AS TR_BankAccount_ID_C" & vbCrLf
            SqlStr &= ",BA.RowName AS TR_BankAccount_ID_N" & vbCrLf
            SqlStr &= ",P.RowCode AS GN_Person_ID_C" & vbCrLf
            SqlStr &= ",P.RowName AS GN_Person_ID_N" & vbCrLf
            ' This is built with + concatenation and LEFT JOINs. If no TR_RecPayH or
            ' TR_Fix_RecPayType row is found, SQL Server's default null handling makes the whole
            ' TR_RecPayH_DocNo NULL.
            SqlStr &= ",FRPT.RowName + N' ' + CAST(RPH.DocNo AS NVARCHAR(100)) AS TR_RecPayH_DocNo " & vbCrLf
            SqlStr &= "" & vbCrLf
            SqlStr &= ",U1.RowName AS InsertedBy_N" & vbCrLf
            SqlStr &= ",U2.RowName AS UpdatedBy_N" & vbCrLf
            SqlStr &= "FROM TR_POSTransaction A " & vbCrLf
            SqlStr &= "LEFT JOIN TR_BankAccountPOS BAP ON A.TR_BankAccountPOS_ID = BAP.RowID" & vbCrLf
            SqlStr &= "LEFT JOIN TR_BankAccount BA ON BAP.TR_BankAccount_ID = BA.RowID" & vbCrLf
            SqlStr &= "LEFT JOIN GN_Person P ON A.GN_Person_ID = P.RowID" & vbCrLf
            SqlStr &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
            SqlStr &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
            SqlStr &= "LEFT JOIN TR_RecPayH RPH ON A.TR_RecPayH_ID = RPH.RowID" & vbCrLf
            SqlStr &= "LEFT JOIN TR_Fix_RecPayType FRPT ON RPH.TR_Fix_RecPayType_ID = FRPT.RowID" & vbCrLf
            SqlStr &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            ' FDate is stored as text, so BETWEEN compares strings. The range is right only when
            ' both bounds and the stored values share the same fixed-width format.
            SqlStr &= "AND (A.FDate BETWEEN @FDate1 AND @FDate2)" & vbCrLf
            ' Both ID parameters are added further down even when their conditions are left out
            ' here; SQL Server ignores parameters the text does not use.
            If TR_BankAccountPOS_ID_ > -1 Then
                SqlStr &= "AND (A.TR_BankAccountPOS_ID = @TR_BankAccountPOS_ID)" & vbCrLf
            End If
            If GN_Person_ID_ > -1 Then
                SqlStr &= "AND (A.GN_Person_ID = @GN_Person_ID)" & vbCrLf
            End If
            SqlStr &= "" & vbCrLf

            ' The inner query is wrapped as the derived table Q, so Where_ can filter on computed
            ' aliases such as GN_Person_ID_N as well as on A's columns. Where_ is appended
            ' verbatim after WHERE (1=1), so it must be empty or begin with a connector such as
            ' AND.
            Dim str_Cmd As String = ""
            ' READ UNCOMMITTED lets this read proceed without waiting on locks held by open
            ' transactions, at the cost of possibly returning rows that those transactions later
            ' roll back.
            str_Cmd &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            str_Cmd &= "SELECT * FROM " & vbCrLf
            str_Cmd &= "(" & SqlStr & ")Q" & vbCrLf
            str_Cmd &= "WHERE (1=1) " & vbCrLf
            str_Cmd &= "" & Where_ & "" & vbCrLf
            str_Cmd &= "" & vbCrLf

            CN_.Open()

            With CM_
                .Connection = CN_
                .CommandType = CommandType.Text
                .CommandText = str_Cmd
                With .Parameters
                    .AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                    .AddWithValue("@TR_BankAccountPOS_ID", TR_BankAccountPOS_ID_)
                    .AddWithValue("@GN_Person_ID", GN_Person_ID_)
                    .AddWithValue("@FDate1", FDate1_)
                    .AddWithValue("@FDate2", FDate2_)
                End With
            End With

            DA_.SelectCommand = CM_
            DA_.Fill(DT_)

        Catch Sq_Exp As SqlException
            Err_.ErrDesc = Sq_Exp.Message
            Err_.ErrNumber = Err.Number & "/" & Sq_Exp.ErrorCode
            Err_.ErrRutine = (ClassFullName_ & "Select_All")
            Throw

        Catch Exp As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = (ClassFullName_ & "Select_All")
            Throw

        Finally
            CM_.Dispose()
            DA_.Dispose()
            If CN_.State = ConnectionState.Open Then CN_.Close()

        End Try

        Return (DT_.Tables(0))
    End Function

    Public Function Select_For_AutoDoc(ByVal Where_ As String) As DataTable

        Dim DT_ As New DataSet

        Return (DT_.Tables(0))
    End Function

    ''' <summary>
    ''' Returns the row's TR_RecPayH_ID, or -1 when the row is missing or the column is NULL; -1 is
    ''' the fallback given to GetNumericValue. Each call runs its own Select_By_RowID query and can
    ''' throw as that method does.
    ''' </summary>
    Public Function Get_TR_RecPayH(ByVal RowID_ As Int64) As Int64
        Dim Id_ As Int64 = -1

        Dim DT As DataTable = Select_By_RowID(RowID_)
        If DT.Rows.Count > 0 Then
            Id_ = CType(GetNumericValue(DT.Rows(0)(TR_RecPayH_ID), -1), Int64)
        End If

        Return Id_
    End Function

    ''' <summary>
    ''' Same pattern for BN_AccountTransaction_ID. CanEdit and CanDelete treat any result other than
    ''' -1 as a link to banking.
    ''' </summary>
    Public Function Get_BN_AccountTransaction_ID(ByVal RowID_ As Int64) As Int64
        Dim Id_ As Int64 = -1

        Dim DT As DataTable = Select_By_RowID(RowID_)
        If DT.Rows.Count > 0 Then
            Id_ = CType(GetNumericValue(DT.Rows(0)(BN_AccountTransaction_ID), -1), Int64)
        End If

        Return Id_
    End Function

    ''' <summary>
    ''' Finds a row of the current company linked to the given BN_AccountTransaction_ID, or returns
    ''' -1. There is no ORDER BY, so TOP 1 picks an unspecified row when several share the link.
    ''' Unlike the other reads, errors are recorded in Err_ and not rethrown, so -1 can mean either
    ''' no row or a failure.
    ''' </summary>
    Public Function Get_RowID_By_BN_AccountTransaction_ID(ByVal BN_AccountTransaction_ID_ As Int64) As Int64
        Dim RowID_ As Int64 = -1

        Dim CN_ As New SqlConnection(CnString)
        Dim CM_ As New SqlCommand
        Try

            Dim Str_Select As String = ""
            Str_Select &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Str_Select &= "SELECT TOP 1 A.RowID" & vbCrLf
            Str_Select &= "FROM TR_POSTransaction A" & vbCrLf
            Str_Select &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            Str_Select &= "AND (A.BN_AccountTransaction_ID = @BN_AccountTransaction_ID)" & vbCrLf
            Str_Select &= "" & vbCrLf

            CN_.Open()
            With CM_
                .Connection = CN_
                .CommandType = CommandType.Text
                .CommandText = Str_Select
                With .Parameters
                    .AddWithValue("@BN_AccountTransaction_ID", BN_AccountTransaction_ID_)
                    .AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                End With
            End With

            ' ExecuteScalar returns Nothing when no row matches. GetNumericValue is given -1 as
            ' the value to use in that case.
            RowID_ = CType(GetNumericValue(CM_.ExecuteScalar, -1), Int64)

        Catch Sq_Exp As SqlException
            Err_.ErrDesc = Sq_Exp.Message
            Err_.ErrNumber = Err.Number & "/" & Sq_Exp.ErrorCode
            Err_.ErrRutine = (ClassFullName_ & "Get_RowID_By_BN_AccountTransaction_ID")

        Catch Exp As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = (ClassFullName_ & "Get_RowID_By_BN_AccountTransaction_ID")

        Finally
            CM_ = Nothing
            If CN_.State = ConnectionState.Open Then CN_.Close()

        End Try

        Return (RowID_)
    End Function

#End Region

#Region "Other Functions"

    ''' <summary>
    ''' Returns True only when the row exists and has no BN_AccountTransaction_ID link. On failure
    ''' it sets Err_.ErrDesc to the message for the failed check, and shows it through Err_.MsgErr
    ''' if IsShowErrMsg_ is True. For example, a row with BN_AccountTransaction_ID 57 fails the
    ''' second check. The row is read once per check, and exceptions from Select_By_RowID propagate.
    ''' </summary>
    Public Function CanEdit(ByVal RowID_ As Int64, ByVal IsShowErrMsg_ As Boolean) As Boolean

        Dim B As Boolean = False

        ' Clearing first stops a message left over from an earlier call from being shown when this
        ' call fails.
        Err_.ClearErr()

        '-----------------------Is Exists-------------------
        If Select_By_RowID(RowID_).Rows.Count <= 0 Then
            Err_.ErrDesc = "برگه انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
            GoTo Jmp
        End If
        '-----------------------Is Exists-------------------


        '-----------------------Is From Banking-------------------
        If Get_BN_AccountTransaction_ID(RowID_) <> -1 Then
            Err_.ErrDesc = "برگه انتخاب شده بصورت اتوماتیک از طریق سیستم بانکداری تولید شده است، امکان ویرایش وجود ندارد"
            GoTo Jmp
        End If
        '-----------------------Is From Banking-------------------


        B = True


' Both failing checks jump here with B still False, skipping the assignment that marks success.
Jmp:
        If Not B And IsShowErrMsg_ Then Err_.MsgErr()
        Return B

    End Function

    ''' <summary>
    ''' Same checks and flow as CanEdit, with delete-specific messages. Delete_ does not call it, so
    ''' the check happens only where callers run it before deleting.
    ''' </summary>
    Public Function CanDelete(ByVal RowID_ As Int64, ByVal IsShowErrMsg_ As Boolean) As Boolean

        Dim B As Boolean = False

        Err_.ClearErr()

        '-----------------------Is Exists-------------------
        If Select_By_RowID(RowID_).Rows.Count <= 0 Then
            Err_.ErrDesc = "برگه انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
            GoTo Jmp
        End If
        '-----------------------Is Exists-------------------

        '-----------------------Is From Banking-------------------
        If Get_BN_AccountTransaction_ID(RowID_) <> -1 Then
            Err_.ErrDesc = "برگه انتخاب شده بصورت اتوماتیک از طریق سیستم بانکداری تولید شده است، امکان حذف وجود ندارد"
            GoTo Jmp
        End If
        '-----------------------Is From Banking-------------------

        B = True


Jmp:
        If Not B And IsShowErrMsg_ Then Err_.MsgErr()
        Return B

    End Function


#End Region


End Class
End Namespace
