' Generates automatic accounting entries for operations on received cheques. Each of the three
' functions takes one cheque detail record ID and a document header ID. It reads the detail row,
' then its cheque header row, resolves the account tree IDs it needs through
' AC_AccountTree_ForOtherParts and builds a text description. In INSERT mode it then writes two
' AC_DocD rows under the given header. The detail row must be read first because it supplies the
' header ID and, in TR_ChequeRecD_8 and TR_ChequeRecD_9, the cheque type and guaranty keys that
' decide which accounts are required. Failures leave the function result False and are reported
' through the class's shared Err_ object, while rows are written with the class's Transaction_ and
' Connection_.
Imports System.Data.SqlClient
Imports ERP_Common
Imports ERP_Common.PublicVariables
Imports ERP_Common.AppErrors
Imports WelmeviaLibrary
Imports WelmeviaLibrary.WelmeviaValidation
Imports ERP_DatabaseLayer.General
Imports ERP_Common.Enums

Namespace Accounting
    Partial Public Class AC_AutoDoc

#Region "اشتراکی"

#Region "چک دریافتی"
        ''' <summary>
        ''' وصول چک دریافتی در حساب بانکی
        ''' </summary>
        ''' 
        ''' <param name="TR_ChequeRecD_ID_">رکورد وصول چک</param>
        ''' <param name="AC_DocH_ID_">کد رکورد هدر سند</param>
        ''' <param name="AutoDocMode_">نوع سند</param>
        ''' <returns>خروجی بولی</returns>
        Public Function TR_ChequeRecD_7(ByVal TR_ChequeRecD_ID_ As Long, ByVal AC_DocH_ID_ As Long, ByVal AutoDocMode_ As AutoDocMode) As Boolean
            ' The result starts False and becomes True only after every lookup and, in INSERT
            ' mode, both inserts succeed; each lookup or insert failure jumps to L1, past the line
            ' that sets True.
            TR_ChequeRecD_7 = False
            Try
                '-----------------------------------------------------------------------
                Dim Tot As Decimal = CDec(0)
                ' -1 marks an ID not yet read, and the account tree lookups below treat a returned
                ' -1 as a missing mapping.
                Dim TR_BankAccount_ID As Long = -1
                Dim BankName As String = ""
                Dim ShobeName As String = ""
                Dim BankAccountNo As String = ""
                Dim Serial As String = ""

                Dim TR_ChequeRecH_ID As Long = -1

                '-----------------------------------------------
                Dim Obj As New ERP_DatabaseLayer.Treasury.TR_ChequeRecD
                ' The Treasury reader objects are created without arguments, while the AC_DocD
                ' object further down receives Me.Transaction_ and Me.Connection_.
                Dim DT As DataTable
                ' The detail row is read first because it carries both the cheque header ID and
                ' the bank account that key every later step; only the first returned row is used.
                DT = Obj.Select_By_RowID(TR_ChequeRecD_ID_)
                If DT.Rows.Count > 0 Then
                    TR_ChequeRecH_ID = CLng(Validating.GetNumericValue(DT.Rows(0)("TR_ChequeRecH_ID")))
                    TR_BankAccount_ID = CLng(Validating.GetNumericValue(DT.Rows(0)("TR_BankAccount_ID")))
                Else
                    ' An empty result sets only the description on Err_ and jumps to L1, so the
                    ' function returns False before anything is written to the document.
                    Err_.ErrDesc = "عملیات چک دریافتی یافت نشد"
                    GoTo L1
                End If
                '-----------------------------------------
                Dim Obj1 As New ERP_DatabaseLayer.Treasury.TR_ChequeRecH
                Dim DT1 As DataTable
                ' The header row supplies the amount and the cheque identity fields; Tot is used
                ' unchanged as the amount of both rows written below.
                DT1 = Obj1.Select_By_RowID(TR_ChequeRecH_ID)
                If DT1.Rows.Count > 0 Then
                    Tot = Validating.GetNumericValue(DT1.Rows(0)("Tot"))
                    BankName = Validating.GetStringValue(DT1.Rows(0)("BankName"))
                    ShobeName = Validating.GetStringValue(DT1.Rows(0)("ShobeName"))
                    BankAccountNo = Validating.GetStringValue(DT1.Rows(0)("BankAccountNo"))
                    Serial = Validating.GetStringValue(DT1.Rows(0)("Serial"))
                Else
                    Err_.ErrDesc = "چک دریافتی یافت نشد"
                    GoTo L1
                End If
                '----------------------------------------------------------------------------------------------
                Dim Obj6 As New Accounting.AC_AccountTree_ForOtherParts
                ' Both account tree lookups are keyed by the same bank account ID and differ only
                ' in the selector passed first; either missing mapping stops the function before
                ' any row is inserted.
                Dim AC_AccountTree_ID_BNS As Long = Obj6.Get_AC_AccountTree_ID(7, TR_BankAccount_ID)
                If AC_AccountTree_ID_BNS = -1 Then
                    Err_.ErrDesc = "سر فصل مربوط به اسناد دریافتنی در جریان وصول حساب بانکی یافت نشد"
                    GoTo L1
                End If

                '----------------------------------------------------------------------------------------------
                Dim AC_AccountTree_ID_Bank As Long = Obj6.Get_AC_AccountTree_ID(1, TR_BankAccount_ID)
                If AC_AccountTree_ID_Bank = -1 Then
                    Err_.ErrDesc = "سر فصل مربوط به موجودی حساب بانکی یافت نشد"
                    GoTo L1
                End If
                '----------------------------------------------------------------------------------------------
                Dim SubID As Integer = 0
                '-----------------------------------------------------------------------------------
                Dim Obj8 As New AC_DocD(Me.Transaction_, Me.Connection_)
                ' SortInDocH and SubID are per-row values filled in inside the INSERT branch,
                ' where SubID counts 1 and then 2 for the two rows of this entry.
                Dim SortInDocH As Long = 0
                '-----------------------------------------------------------------------------------
                Dim Fix_AutoDoc As Enums.AC_Fix_AutoDoc = Enums.AC_Fix_AutoDoc.وصول_اسناد_دریافتنی

                ' A separate identifier is generated for each of the two rows.
                Dim UID As String = ""
                '----------------------------------------------------------
                Dim Desc As String = ""

                ' Each field is appended with a trailing space: for Serial "1024" the text gets
                ' the serial label, 1024 and a space, then bank, branch and account number each
                ' followed by a space, so it ends in a space and an empty field leaves two spaces
                ' in a row.
                Desc = Desc & "وصول در حساب بانکی چک "

                Desc = Desc & "شماره " & Serial.ToString & " "
                Desc = Desc & BankName & " "
                Desc = Desc & ShobeName & " "
                Desc = Desc & BankAccountNo & " "

                '----------------------------------------------------------
                Select Case AutoDocMode_
                    ' Only INSERT writes rows; UPDATE and any other mode fall through without
                    ' writing, and the function still returns True.
                    Case AutoDocMode.INSERT
                        UID = Get_UniqueIdentifier.ToString
                        ' The sort position is requested from AC_DocD before each insert rather
                        ' than incremented locally, so the second request is made after the first
                        ' row already exists under the header.
                        SortInDocH = Obj8.Get_New_SortInDocH(AC_DocH_ID_)
                        ' This first row posts the bank account tree with no float account (-1)
                        ' and Tot in the first of the two amount arguments; the second row mirrors
                        ' it with Tot in the other argument, so the pair carries equal and
                        ' opposite amounts.
                        SubID = SubID + 1
                        '-----------------------------------------------
                        If Obj8.Insert_(AC_DocH_ID_, AC_AccountTree_ID_Bank, -1, -1, -1, Enums.GN_Fix_Systems.نرم_افزار, Tot, 0, SortInDocH, Fix_AutoDoc, TR_ChequeRecD_ID_, SubID, Desc, UID, True) = False Then
                            GoTo L1
                        End If
                        '-----------------------------------------------
                        UID = Get_UniqueIdentifier.ToString
                        ' The second row takes a new UID, a new sort position and SubID 2, and
                        ' posts the tree found with selector 7.
                        SortInDocH = Obj8.Get_New_SortInDocH(AC_DocH_ID_)
                        SubID = SubID + 1
                        '-----------------------------------------------
                        If Obj8.Insert_(AC_DocH_ID_, AC_AccountTree_ID_BNS, -1, -1, -1, Enums.GN_Fix_Systems.نرم_افزار, 0, Tot, SortInDocH, Fix_AutoDoc, TR_ChequeRecD_ID_, SubID, Desc, UID, True) = False Then
                            ' If this second insert fails, the first row has already been inserted
                            ' through Transaction_, so only a rollback of that transaction removes
                            ' it; the function returns False without setting a message here.
                            GoTo L1
                        End If
                        '-----------------------------------------------
                    Case AutoDocMode.UPDATE
                        '-----------------------------------------------
                        '-----------------------------------------------
                    Case Else
                        '-----------------------------------------------
                End Select

                '--------------------------------------------
                TR_ChequeRecD_7 = True
                '-------------------------------------------------
L1:
                '-------------------------------------------------
            Catch ex As Exception
                ' Any exception is recorded from the VB Err object, which the Catch block
                ' populates, together with this routine's full name; the result stays False.
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = "ERP_DatabaseLayer.Accounting.AC_AutoDoc.TR_ChequeRecD_7"
                End With
            End Try
        End Function

        ''' <summary>
        ''' عودت دادن چک دریافتی
        ''' </summary>
        ''' 
        ''' <param name="TR_ChequeRecD_ID_">رکورد وصول چک</param>
        ''' <param name="AC_DocH_ID_">کد رکورد هدر سند</param>
        ''' <param name="AutoDocMode_">نوع سند</param>
        ''' <returns>خروجی بولی</returns>
        Public Function TR_ChequeRecD_8(ByVal TR_ChequeRecD_ID_ As Long, ByVal AC_DocH_ID_ As Long, ByVal AutoDocMode_ As AutoDocMode, ByVal TR_RecPayH_Mode As Boolean, ByVal TR_RecPayH_ID_ As Long) As Boolean
            ' TR_RecPayH_Mode decides both the document kind and which record ID the rows point
            ' back to; TR_RecPayH_ID_ is read only when it is True.
            TR_ChequeRecD_8 = False
            Try
                '-----------------------------------------------------------------------
                Dim Tot As Decimal = CDec(0)
                Dim GN_Person_ID As Long = -1
                Dim TR_Coffer_ID As Long = -1
                Dim BankName As String = ""
                Dim ShobeName As String = ""
                Dim BankAccountNo As String = ""
                Dim Serial As String = ""

                Dim TR_Fix_ChequeType_ID As Integer = -1
                Dim TR_GuarantyType_ID As Long = -1
                Dim TR_GuarantyTypeObverse_ID As Long = -1
                Dim BN_Account_ID As Long = -1
                Dim BN_Loan_ID As Long = -1
                ' Nothing gives the enum its zero value until the header row assigns the stored
                ' number.
                Dim TR_Fix_ChequeRecFromType_ID As TR_Fix_ChequeRecFromType = Nothing
                Dim AC_AccountTree_ID_Payer As Long = -1
                Dim AC_AccountFloat_ID_Payer As Long = -1
                Dim TR_ChequeRecH_ID As Long = -1

                '-----------------------------------------------
                Dim Obj As New ERP_DatabaseLayer.Treasury.TR_ChequeRecD
                Dim DT As DataTable
                DT = Obj.Select_By_RowID(TR_ChequeRecD_ID_)
                If DT.Rows.Count > 0 Then
                    TR_ChequeRecH_ID = CLng(Validating.GetNumericValue(DT.Rows(0)("TR_ChequeRecH_ID")))
                    ' Cheque types 1 and 2 are the only values acted on below: type 1 requires the
                    ' coffer and counterpart trees, and type 2 requires the two guaranty trees.
                    TR_Fix_ChequeType_ID = CInt(Validating.GetNumericValue(DT.Rows(0)("TR_Fix_ChequeType_ID")))
                    TR_GuarantyType_ID = CLng(Validating.GetNumericValue(DT.Rows(0)("TR_GuarantyType_ID")))
                    TR_GuarantyTypeObverse_ID = CLng(Validating.GetNumericValue(DT.Rows(0)("TR_GuarantyTypeObverse_ID")))
                Else
                    Err_.ErrDesc = "عملیات چک دریافتی یافت نشد"
                    GoTo L3
                End If
                '-----------------------------------------
                Dim Obj1 As New ERP_DatabaseLayer.Treasury.TR_ChequeRecH
                Dim DT1 As DataTable
                DT1 = Obj1.Select_By_RowID(TR_ChequeRecH_ID)
                If DT1.Rows.Count > 0 Then
                    GN_Person_ID = CLng(Validating.GetNumericValue(DT1.Rows(0)("GN_Person_ID")))
                    TR_Coffer_ID = CLng(Validating.GetNumericValue(DT1.Rows(0)("TR_Coffer_ID")))
                    Tot = Validating.GetNumericValue(DT1.Rows(0)("Tot"))
                    BankName = Validating.GetStringValue(DT1.Rows(0)("BankName"))
                    ShobeName = Validating.GetStringValue(DT1.Rows(0)("ShobeName"))
                    BankAccountNo = Validating.GetStringValue(DT1.Rows(0)("BankAccountNo"))
                    Serial = Validating.GetStringValue(DT1.Rows(0)("Serial"))

                    ' BN_Account_ID and BN_Loan_ID decide whether the counterpart comes from the
                    ' person or from a bank account or loan; -1 in both selects the person path.
                    BN_Account_ID = CLng(Validating.GetNumericValue(DT1.Rows(0)("BN_Account_ID")))
                    BN_Loan_ID = CLng(Validating.GetNumericValue(DT1.Rows(0)("BN_Loan_ID")))
                    TR_Fix_ChequeRecFromType_ID = CInt(Validating.GetNumericValue(DT1.Rows(0)("TR_Fix_ChequeRecFromType_ID")))
                    ' The stored payer tree and float replace the looked-up counterpart when
                    ' TR_Fix_ChequeRecFromType_ID is فرد_ثالث.
                    AC_AccountTree_ID_Payer = CLng(Validating.GetNumericValue(DT1.Rows(0)("AC_AccountTree_ID_Payer")))
                    AC_AccountFloat_ID_Payer = CLng(Validating.GetNumericValue(DT1.Rows(0)("AC_AccountFloat_ID_Payer")))
                Else
                    Err_.ErrDesc = "چک دریافتی یافت نشد"
                    GoTo L3
                End If
                '--------------------------------------------------------------------------------------------
                Dim Obj6 As New Accounting.AC_AccountTree_ForOtherParts
                ' Looked up for every cheque but required only for type 1, so a type 2 cheque with
                ' no coffer mapping continues with -1 here.
                Dim AC_AccountTree_ID_CheReOznaDaresteToQ As Long = Obj6.Get_AC_AccountTree_ID(6, TR_Coffer_ID)
                If AC_AccountTree_ID_CheReOznaDaresteToQ = -1 And TR_Fix_ChequeType_ID = 1 Then
                    Err_.ErrDesc = "سر فصل مربوط به اسناد دریافتنی تزد صندوق یافت نشد"
                    GoTo L3
                End If

                '--------------------------------------------------------------------------------------------
                Dim AC_AccountTree_ID_CheReOz As Long = -1
                ' With neither bank account nor loan, the counterpart tree comes from the person;
                ' it is required only for a type 1 cheque from گیرنده_وجه, because the فرد_ثالث
                ' case later uses the stored payer tree instead.
                If (BN_Account_ID = -1) And (BN_Loan_ID = -1) Then
                    AC_AccountTree_ID_CheReOz = Obj6.Get_AC_AccountTree_ID(3, GN_Person_ID)
                    If AC_AccountTree_ID_CheReOz = -1 And TR_Fix_ChequeType_ID = 1 And TR_Fix_ChequeRecFromType_ID = Enums.TR_Fix_ChequeRecFromType.گیرنده_وجه Then
                        Err_.ErrDesc = "سر فصل مربوط به حسابهای دریافتنی اشخاص یا شرکتها یافت نشد"
                        GoTo L3
                    End If
                Else
                    ' For a positive BN_Account_ID the tree is found from the account's
                    ' BN_Fix_AccountType1_ID, not the account itself; if the account row is
                    ' missing, the type stays -1 and the lookup is made with -1.
                    If BN_Account_ID > 0 Then
                        Dim Obj7 As New ERP_DatabaseLayer.Banking.BN_Account
                        Dim Fix_AccountType1_ID As Integer = -1
                        Dim DT7 As DataTable
                        DT7 = Obj7.Select_By_RowID(BN_Account_ID)
                        If DT7.Rows.Count > 0 Then
                            Fix_AccountType1_ID = CInt(Validating.GetNumericValue(DT7.Rows(0)("BN_Fix_AccountType1_ID")))
                        End If
                        AC_AccountTree_ID_CheReOz = Obj6.Get_AC_AccountTree_ID(32, Fix_AccountType1_ID)
                        If AC_AccountTree_ID_CheReOz = -1 Then
                            Err_.ErrDesc = "سر فصل مربوط به نوع حساب بانکی یافت نشد"
                            GoTo L3
                        End If
                    End If
                    ' A positive loan ID is handled after the account, so if both are positive the
                    ' loan's tree replaces the account's; values such as 0 in both, which are
                    ' neither -1 nor positive, leave the tree at -1 without an error.
                    If BN_Loan_ID > 0 Then
                        Dim Obj8 As New ERP_DatabaseLayer.Banking.BN_Loan
                        Dim Fix_LoanType_ID As Integer = -1
                        Dim DT8 As DataTable
                        DT8 = Obj8.Select_By_RowID(BN_Loan_ID)
                        If DT8.Rows.Count > 0 Then
                            Fix_LoanType_ID = CInt(Validating.GetNumericValue(DT8.Rows(0)("BN_Fix_LoanType_ID")))
                        End If
                        AC_AccountTree_ID_CheReOz = Obj6.Get_AC_AccountTree_ID(34, Fix_LoanType_ID)
                        If AC_AccountTree_ID_CheReOz = -1 Then
                            Err_.ErrDesc = "سر فصل مربوط به نوع وام یافت نشد"
                            GoTo L3
                        End If
                    End If
                End If
                '--------------------------------------------------------------------------------------------
                Dim AC_AccountTree_ID_CheREZW_Guar As Long = Obj6.Get_AC_AccountTree_ID(8, TR_GuarantyType_ID)
                ' The guaranty trees are looked up for every cheque but required only for type 2;
                ' for a type 1 cheque a -1 here is ignored because these values are not chosen
                ' below.
                If AC_AccountTree_ID_CheREZW_Guar = -1 And TR_Fix_ChequeType_ID = 2 Then
                    Err_.ErrDesc = "سر فصل مربوط به اسناد انتظامی نوع تضمین یافت نشد"
                    GoTo L3
                End If
                '--------------------------------------------------------------------------------------------
                Dim AC_AccountTree_ID_CheREZW_Guar_Obv As Long = Obj6.Get_AC_AccountTree_ID(9, TR_GuarantyTypeObverse_ID)
                If AC_AccountTree_ID_CheREZW_Guar_Obv = -1 And TR_Fix_ChequeType_ID = 2 Then
                    Err_.ErrDesc = "سر فصل مربوط به طرف حساب انتظامی نوع طرف تضمین یافت نشد"
                    GoTo L3
                End If
                '--------------------------------------------------------------------------------------------
                Dim AC_AccountFloat_ID_CheReOz As Long = -1
                ' The float account follows the same person, account and loan split: a person's
                ' float comes from the GN_Person row with no error if that row is missing, while
                ' bank account and loan floats must be found.
                If (BN_Account_ID = -1) And (BN_Loan_ID = -1) Then
                    Dim Obj7 As New GN_Person
                    Dim DT7 As DataTable
                    DT7 = Obj7.Select_By_RowID(GN_Person_ID)
                    If DT7.Rows.Count > 0 Then
                        AC_AccountFloat_ID_CheReOz = CLng(Validating.GetNumericValue(DT7.Rows(0)("AC_AccountFloat_ID")))
                    End If
                Else
                    If BN_Account_ID > 0 Then
                        Dim Obj7 As New ERP_DatabaseLayer.Banking.BN_Account
                        AC_AccountFloat_ID_CheReOz = Obj7.Get_AC_AccountFloat_ID(BN_Account_ID)
                        If AC_AccountFloat_ID_CheReOz = -1 Then
                            Err_.ErrDesc = "سر فصل تفصیلی شناور مربوط به حساب بانکی یافت نشد"
                            GoTo L3
                        End If
                    End If
                    ' As with the tree, a positive loan ID overrides a float already taken from
                    ' the bank account.
                    If BN_Loan_ID > 0 Then
                        Dim Obj8 As New ERP_DatabaseLayer.Banking.BN_Loan
                        AC_AccountFloat_ID_CheReOz = Obj8.Get_AC_AccountFloat_ID(BN_Loan_ID)
                        If AC_AccountFloat_ID_CheReOz = -1 Then
                            Err_.ErrDesc = "سر فصل تفصیلی شناور مربوط به وام بانکی یافت نشد"
                            GoTo L3
                        End If
                    End If
                End If
                '----------------------------------------------------------------------------------------------

                Dim SubID As Integer = 0
                '-----------------------------------------------------------------------------------
                Dim Obj9 As New AC_DocD(Me.Transaction_, Me.Connection_)
                Dim SortInDocH As Long = 0


                '-----------------------------------------------------------------------------------
                Dim Fix_AutoDoc As Enums.AC_Fix_AutoDoc = Nothing
                ' In TR_RecPayH_Mode the document kind comes from the header's
                ' TR_Fix_RecPayType_ID; if that row is missing or the type is neither Receipt nor
                ' Payment, Fix_AutoDoc keeps its zero default.
                If TR_RecPayH_Mode = True Then
                    Dim BodyTitle As String = ""
                    Dim DocNo As Long = -1
                    Dim TR_Fix_RecPayType_ID As Integer = -1
                    Dim TR_Fix_RecPayHType_ID As Integer = -1
                    Dim Obj7 As New ERP_DatabaseLayer.Treasury.TR_RecPayH
                    Dim DT7 As DataTable
                    DT7 = Obj7.Select_By_RowID(TR_RecPayH_ID_)
                    If DT7.Rows.Count > 0 Then
                        DocNo = CLng(Validating.GetNumericValue(DT7.Rows(0)("DocNo")))
                        TR_Fix_RecPayType_ID = CInt(Validating.GetNumericValue(DT7.Rows(0)("TR_Fix_RecPayType_ID")))
                        TR_Fix_RecPayHType_ID = CInt(Validating.GetNumericValue(DT7.Rows(0)("TR_Fix_RecPayHType_ID")))
                    End If
                    '------------------------------------------------
                    Select Case TR_Fix_RecPayType_ID
                        ' Receipt and Payment map to different AC_Fix_AutoDoc values, which are
                        ' stored on both rows together with RowID.
                        Case (Enums.TR_Fix_RecPayType.Receipt)
                            BodyTitle = "رسید دریافت شماره " & DocNo.ToString & " "
                            Fix_AutoDoc = Enums.AC_Fix_AutoDoc.رسید_وصول_اسناد_دریافتنی
                        Case (Enums.TR_Fix_RecPayType.Payment)
                            BodyTitle = "اعلامیه پرداخت شماره " & DocNo.ToString & " "
                            Fix_AutoDoc = Enums.AC_Fix_AutoDoc.اعلامیه_پرداخت_اسناد_پرداختنی
                    End Select
                End If
                If TR_RecPayH_Mode = False Then
                    Fix_AutoDoc = Enums.AC_Fix_AutoDoc.عودت_اسناد_دریافتنی
                End If
                '----------------------------------------------------------
                Dim UID As String = ""
                '----------------------------------------------------------
                Dim Desc As String = ""

                Desc = Desc & "عودت دادن چک "
                ' Type 2 cheques get an extra word in the description; the rest follows the same
                ' pattern as TR_ChequeRecD_7, with each field followed by a space.
                If TR_Fix_ChequeType_ID = 2 Then
                    Desc = Desc & "تضمینی "
                End If
                Desc = Desc & "شماره " & Serial.ToString & " "
                Desc = Desc & BankName & " "
                Desc = Desc & ShobeName & " "
                Desc = Desc & BankAccountNo & " "

                '----------------------------------------------------------
                Dim RowID As Long = -1
                ' RowID is the source reference passed to both rows: the receipt or payment header
                ' in TR_RecPayH_Mode, otherwise the cheque detail record.
                If TR_RecPayH_Mode = True Then
                    RowID = TR_RecPayH_ID_
                Else
                    RowID = TR_ChequeRecD_ID_
                End If

                '----------------------------------------------------------
                Dim AC_AccountTree_ID_Deb As Long = -1
                Dim AC_AccountTree_ID_Cre As Long = -1

                ' Debit and credit trees are chosen from the cheque type and
                ' TR_Fix_ChequeRecFromType_ID; any other combination leaves both at -1, and the
                ' inserts receive those -1 values.
                Select Case TR_Fix_ChequeType_ID
                    Case 1
                        ' For گیرنده_وجه the counterpart resolved above is debited against the
                        ' coffer tree, keeping the person, bank account or loan float.
                        If TR_Fix_ChequeRecFromType_ID = Enums.TR_Fix_ChequeRecFromType.گیرنده_وجه Then
                            AC_AccountTree_ID_Deb = AC_AccountTree_ID_CheReOz
                            AC_AccountTree_ID_Cre = AC_AccountTree_ID_CheReOznaDaresteToQ
                        ElseIf TR_Fix_ChequeRecFromType_ID = Enums.TR_Fix_ChequeRecFromType.فرد_ثالث Then
                            ' For فرد_ثالث the stored payer tree takes the debit side and the
                            ' payer float replaces the counterpart float, so the counterpart tree
                            ' found earlier is not used for the rows.
                            AC_AccountTree_ID_Deb = AC_AccountTree_ID_Payer
                            AC_AccountTree_ID_Cre = AC_AccountTree_ID_CheReOznaDaresteToQ

                            AC_AccountFloat_ID_CheReOz = AC_AccountFloat_ID_Payer
                        End If
                    Case 2
                        ' For type 2 the guaranty obverse tree is debited and the guaranty tree
                        ' credited; with فرد_ثالث the payer tree and float take the debit side
                        ' instead.
                        If TR_Fix_ChequeRecFromType_ID = Enums.TR_Fix_ChequeRecFromType.گیرنده_وجه Then
                            AC_AccountTree_ID_Deb = AC_AccountTree_ID_CheREZW_Guar_Obv
                            AC_AccountTree_ID_Cre = AC_AccountTree_ID_CheREZW_Guar
                        ElseIf TR_Fix_ChequeRecFromType_ID = Enums.TR_Fix_ChequeRecFromType.فرد_ثالث Then
                            AC_AccountTree_ID_Deb = AC_AccountTree_ID_Payer
                            AC_AccountTree_ID_Cre = AC_AccountTree_ID_CheREZW_Guar

                            AC_AccountFloat_ID_CheReOz = AC_AccountFloat_ID_Payer
                        End If
                End Select


                '----------------------------------------------------------
                Select Case AutoDocMode_
                    ' Only INSERT writes rows: the debit row carries the chosen float and Tot in
                    ' the first amount argument, and the credit row has no float and Tot in the
                    ' second.
                    Case AutoDocMode.INSERT
                        UID = Get_UniqueIdentifier.ToString
                        ' The sort position is fetched again before each row and SubID runs 1 then
                        ' 2, so the two rows share Fix_AutoDoc and RowID but stay distinguishable.
                        SortInDocH = Obj9.Get_New_SortInDocH(AC_DocH_ID_)
                        SubID = SubID + 1
                        '-----------------------------------------------
                        If Obj9.Insert_(AC_DocH_ID_, AC_AccountTree_ID_Deb, AC_AccountFloat_ID_CheReOz, -1, -1, Enums.GN_Fix_Systems.نرم_افزار, Tot, 0, SortInDocH, Fix_AutoDoc, RowID, SubID, Desc, UID, True) = False Then
                            GoTo L3
                        End If
                        '-----------------------------------------------
                        UID = Get_UniqueIdentifier.ToString
                        SortInDocH = Obj9.Get_New_SortInDocH(AC_DocH_ID_)
                        SubID = SubID + 1
                        '-----------------------------------------------
                        If Obj9.Insert_(AC_DocH_ID_, AC_AccountTree_ID_Cre, -1, -1, -1, Enums.GN_Fix_Systems.نرم_افزار, 0, Tot, SortInDocH, Fix_AutoDoc, RowID, SubID, Desc, UID, True) = False Then
                            ' A failure on this second insert returns False after the debit row
                            ' was already inserted through Transaction_.
                            GoTo L3
                        End If
                        '-----------------------------------------------
                    Case AutoDocMode.UPDATE
                        '-----------------------------------------------
                        '-----------------------------------------------
                    Case Else
                        '-----------------------------------------------
                End Select

                '--------------------------------------------
                TR_ChequeRecD_8 = True
                '-------------------------------------------------
L3:
                '-------------------------------------------------
            Catch ex As Exception
                ' Exceptions are reported as in TR_ChequeRecD_7, under this routine's name.
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = "ERP_DatabaseLayer.Accounting.AC_AutoDoc.TR_ChequeRecD_8"
                End With
            End Try
        End Function

        ''' <summary>
        ''' سوخت چک
        ''' </summary>
        ''' 
        ''' <param name="TR_ChequeRecD_ID_">رکورد وصول چک</param>
        ''' <param name="AC_DocH_ID_">کد رکورد هدر سند</param>
        ''' <param name="AutoDocMode_">نوع سند</param>
        ''' <returns>خروجی بولی</returns>
        Public Function TR_ChequeRecD_9(ByVal TR_ChequeRecD_ID_ As Long, ByVal AC_DocH_ID_ As Long, ByVal AutoDocMode_ As AutoDocMode) As Boolean
            ' Unlike TR_ChequeRecD_8, this function always links the rows to the cheque detail
            ' record and always takes the counterpart from the person on the cheque header, with
            ' no bank account, loan or payer branches.
            TR_ChequeRecD_9 = False
            Try
                '-----------------------------------------------------------------------
                Dim Tot As Decimal = CDec(0)
                Dim GN_Person_ID As Long = -1
                Dim TR_Coffer_ID As Long = -1
                Dim BankName As String = ""
                Dim ShobeName As String = ""
                Dim BankAccountNo As String = ""
                Dim Serial As String = ""

                Dim TR_Fix_ChequeType_ID As Integer = -1
                Dim TR_GuarantyType_ID As Long = -1
                Dim TR_GuarantyTypeObverse_ID As Long = -1
                Dim TR_ChequeRecH_ID As Long = -1

                '-----------------------------------------------
                Dim Obj As New ERP_DatabaseLayer.Treasury.TR_ChequeRecD
                Dim DT As DataTable
                DT = Obj.Select_By_RowID(TR_ChequeRecD_ID_)
                If DT.Rows.Count > 0 Then
                    TR_ChequeRecH_ID = CLng(Validating.GetNumericValue(DT.Rows(0)("TR_ChequeRecH_ID")))
                    ' As in TR_ChequeRecD_8, only cheque types 1 and 2 produce accounts, and the
                    ' type decides which missing mappings count as errors.
                    TR_Fix_ChequeType_ID = CInt(Validating.GetNumericValue(DT.Rows(0)("TR_Fix_ChequeType_ID")))
                    TR_GuarantyType_ID = CLng(Validating.GetNumericValue(DT.Rows(0)("TR_GuarantyType_ID")))
                    TR_GuarantyTypeObverse_ID = CLng(Validating.GetNumericValue(DT.Rows(0)("TR_GuarantyTypeObverse_ID")))
                Else
                    Err_.ErrDesc = "عملیات چک دریافتی یافت نشد"
                    GoTo L1
                End If
                '-----------------------------------------
                Dim Obj1 As New ERP_DatabaseLayer.Treasury.TR_ChequeRecH
                Dim DT1 As DataTable
                DT1 = Obj1.Select_By_RowID(TR_ChequeRecH_ID)
                ' The header supplies the person and coffer keys used by the lookups below, as
                ' well as the amount.
                If DT1.Rows.Count > 0 Then
                    GN_Person_ID = CLng(Validating.GetNumericValue(DT1.Rows(0)("GN_Person_ID")))
                    TR_Coffer_ID = CLng(Validating.GetNumericValue(DT1.Rows(0)("TR_Coffer_ID")))
                    Tot = Validating.GetNumericValue(DT1.Rows(0)("Tot"))
                    BankName = Validating.GetStringValue(DT1.Rows(0)("BankName"))
                    ShobeName = Validating.GetStringValue(DT1.Rows(0)("ShobeName"))
                    BankAccountNo = Validating.GetStringValue(DT1.Rows(0)("BankAccountNo"))
                    Serial = Validating.GetStringValue(DT1.Rows(0)("Serial"))
                Else
                    Err_.ErrDesc = "چک دریافتی یافت نشد"
                    GoTo L1
                End If
                '--------------------------------------------------------------------------------------------
                Dim Obj6 As New Accounting.AC_AccountTree_ForOtherParts
                ' The coffer tree is required only for type 1.
                Dim AC_AccountTree_ID_CheReOznaDaresteToQ As Long = Obj6.Get_AC_AccountTree_ID(6, TR_Coffer_ID)
                If AC_AccountTree_ID_CheReOznaDaresteToQ = -1 And TR_Fix_ChequeType_ID = 1 Then
                    Err_.ErrDesc = "سر فصل مربوط به اسناد دریافتنی تزد صندوق یافت نشد"
                    GoTo L1
                End If

                '--------------------------------------------------------------------------------------------
                Dim AC_AccountTree_ID_CheReOz As Long = Obj6.Get_AC_AccountTree_ID(4, GN_Person_ID)
                ' The person counterpart uses selector 4, not the selector 3 used in
                ' TR_ChequeRecD_8, and is required for every type 1 cheque regardless of who it
                ' was received from.
                If AC_AccountTree_ID_CheReOz = -1 And TR_Fix_ChequeType_ID = 1 Then
                    Err_.ErrDesc = "سر فصل مربوط به حسابهای پرداختنی اشخاص یا شرکتها یافت نشد"
                    GoTo L1
                End If
                '--------------------------------------------------------------------------------------------
                Dim AC_AccountTree_ID_CheREZW_Guar As Long = Obj6.Get_AC_AccountTree_ID(8, TR_GuarantyType_ID)
                ' Both guaranty trees are required only for type 2.
                If AC_AccountTree_ID_CheREZW_Guar = -1 And TR_Fix_ChequeType_ID = 2 Then
                    Err_.ErrDesc = "سر فصل مربوط به اسناد انتظامی نوع تضمین یافت نشد"
                    GoTo L1
                End If
                '--------------------------------------------------------------------------------------------
                Dim AC_AccountTree_ID_CheREZW_Guar_Obv As Long = Obj6.Get_AC_AccountTree_ID(9, TR_GuarantyTypeObverse_ID)
                If AC_AccountTree_ID_CheREZW_Guar_Obv = -1 And TR_Fix_ChequeType_ID = 2 Then
                    Err_.ErrDesc = "سر فصل مربوط به طرف حساب انتظامی نوع طرف تضمین یافت نشد"
                    GoTo L1
                End If
                '--------------------------------------------------------------------------------------------
                Dim AC_AccountFloat_ID_CheReOz As Long = -1
                ' The float is always taken from the person record; a missing person row leaves it
                ' at -1 without an error, and the debit row is then inserted with -1.
                Dim Obj7 As New GN_Person
                Dim DT7 As DataTable
                DT7 = Obj7.Select_By_RowID(GN_Person_ID)
                If DT7.Rows.Count > 0 Then
                    AC_AccountFloat_ID_CheReOz = CLng(Validating.GetNumericValue(DT7.Rows(0)("AC_AccountFloat_ID")))
                End If

                '----------------------------------------------------------------------------------------------

                Dim SubID As Integer = 0
                '-----------------------------------------------------------------------------------
                Dim Obj8 As New AC_DocD(Me.Transaction_, Me.Connection_)
                Dim SortInDocH As Long = 0

                '-----------------------------------------------------------------------------------
                Dim Fix_AutoDoc As Enums.AC_Fix_AutoDoc = Enums.AC_Fix_AutoDoc.سوخت_اسناد_دریافتنی

                Dim UID As String = ""
                '----------------------------------------------------------
                Dim Desc As String = ""

                Desc = Desc & "سوخت شدن چک "
                ' Type 2 adds the guaranty word; the rest of the description follows the same
                ' pattern and trailing spaces as the other two functions.
                If TR_Fix_ChequeType_ID = 2 Then
                    Desc = Desc & "تضمینی "
                End If
                Desc = Desc & "شماره " & Serial.ToString & " "
                Desc = Desc & BankName & " "
                Desc = Desc & ShobeName & " "
                Desc = Desc & BankAccountNo & " "

                '----------------------------------------------------------
                Dim AC_AccountTree_ID_Deb As Long = -1
                Dim AC_AccountTree_ID_Cre As Long = -1

                ' A type other than 1 or 2 leaves both trees at -1, and they are passed to the
                ' inserts unchanged.
                Select Case TR_Fix_ChequeType_ID
                    Case 1
                        ' Type 1 debits the person's tree against the coffer tree, and type 2
                        ' debits the guaranty obverse tree against the guaranty tree.
                        AC_AccountTree_ID_Deb = AC_AccountTree_ID_CheReOz
                        AC_AccountTree_ID_Cre = AC_AccountTree_ID_CheReOznaDaresteToQ
                    Case 2
                        AC_AccountTree_ID_Deb = AC_AccountTree_ID_CheREZW_Guar_Obv
                        AC_AccountTree_ID_Cre = AC_AccountTree_ID_CheREZW_Guar
                End Select

                '----------------------------------------------------------
                Select Case AutoDocMode_
                    ' Only INSERT writes rows; UPDATE and other modes return True with no rows.
                    Case AutoDocMode.INSERT
                        UID = Get_UniqueIdentifier.ToString
                        ' The debit row gets its own sort position, SubID 1 and a new UID, and it
                        ' is the only row that carries the person float.
                        SortInDocH = Obj8.Get_New_SortInDocH(AC_DocH_ID_)
                        SubID = SubID + 1
                        '-----------------------------------------------
                        If Obj8.Insert_(AC_DocH_ID_, AC_AccountTree_ID_Deb, AC_AccountFloat_ID_CheReOz, -1, -1, Enums.GN_Fix_Systems.نرم_افزار, Tot, 0, SortInDocH, Fix_AutoDoc, TR_ChequeRecD_ID_, SubID, Desc, UID, True) = False Then
                            GoTo L1
                        End If
                        '-----------------------------------------------
                        UID = Get_UniqueIdentifier.ToString
                        ' The second row takes a new UID, a sort position requested after the
                        ' first insert and SubID 2, with Tot in the second amount argument and no
                        ' float.
                        SortInDocH = Obj8.Get_New_SortInDocH(AC_DocH_ID_)
                        SubID = SubID + 1
                        '-----------------------------------------------
                        If Obj8.Insert_(AC_DocH_ID_, AC_AccountTree_ID_Cre, -1, -1, -1, Enums.GN_Fix_Systems.نرم_افزار, 0, Tot, SortInDocH, Fix_AutoDoc, TR_ChequeRecD_ID_, SubID, Desc, UID, True) = False Then
                            ' Failing here leaves the first row inserted through Transaction_ and
                            ' returns False.
                            GoTo L1
                        End If
                        '-----------------------------------------------
                    Case AutoDocMode.UPDATE
                        '-----------------------------------------------
                        '-----------------------------------------------
                    Case Else
                        '-----------------------------------------------
                End Select

                '--------------------------------------------
                TR_ChequeRecD_9 = True
                '-------------------------------------------------
L1:
                '-------------------------------------------------
            Catch ex As Exception
                ' Exceptions are recorded with this routine's name, and the result stays False.
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = "ERP_DatabaseLayer.Accounting.AC_AutoDoc.TR_ChequeRecD_9"
                End With
            End Try
        End Function
#End Region

#End Region

    End Class
End Namespace
