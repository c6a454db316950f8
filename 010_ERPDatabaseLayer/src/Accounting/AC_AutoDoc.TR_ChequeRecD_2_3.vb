' Generates the accounting document lines for a received cheque that is being turned into journal
' entries: TR_ChequeRecD_2 builds one set of lines and TR_ChequeRecD_3 builds the set for handing
' the cheque on to a person or account. Both functions read the cheque detail row, then its header
' row, then resolve account tree IDs through AC_AccountTree_ForOtherParts. They append balanced
' line pairs to an existing AC_DocH through an AC_DocD built on the class's Transaction_ and
' Connection_. Any failed lookup or insert writes to the shared Err_ and jumps to the closing
' label, so the function returns False. Guaranty cheques, with TR_Fix_ChequeType_ID of 2, get an
' extra two pairs before the main pair.
Imports System.Data.SqlClient
Imports WelmeviaLibrary.WelmeviaValidation
Imports ERP_Common
Imports ERP_Common.PublicVariables
Imports ERP_DatabaseLayer.General

Namespace Accounting
    Partial Public Class AC_AutoDoc
        ''' <summary>
        ''' Returns True only when every lookup succeeds and every line is inserted for INSERT mode,
        ''' or at once for UPDATE mode. TR_ChequeRecD_ID_ becomes the reference ID on every inserted
        ''' line. AC_DocH_ID_ must name a header that already exists, because this function only
        ''' adds detail lines to it.
        ''' </summary>
        Public Function TR_ChequeRecD_2(ByVal TR_ChequeRecD_ID_ As Int64, ByVal AC_DocH_ID_ As Int64, ByVal AutoDocMode_ As AutoDocMode) As Boolean
            ' The result starts as False, and only the last statement of the Try block sets it to
            ' True. Every GoTo Line1 and the Catch block therefore leave False.
            TR_ChequeRecD_2 = False
            Try
                ' Every ID starts at -1 because the account lookups below treat -1 as "not found".
                ' The strings start empty so the description still builds when the header lacks
                ' them.
                Dim Amount As Decimal = 0
                Dim GN_Person_ID_Payer As Int64 = -1
                Dim TR_Coffer_ID As Int64 = -1

                Dim BankName As String = ""
                Dim ShobeName As String = ""
                Dim BankAccountNo As String = ""

                Dim Serial As String = ""

                Dim TR_Fix_ChequeType_ID As Integer = -1
                Dim TR_GuarantyType_ID As Int64 = -1
                Dim TR_GuarantyTypeObverse_ID As Int64 = -1

                Dim TR_ChequeRecH_ID As Int64 = -1

                '************** Get Needed Value
                Dim TR_ChequeRecD = New Treasury.TR_ChequeRecD
                ' Only the first returned row is read. An empty table means the detail ID is
                ' unknown, and the function stops.
                Dim TR_ChequeRecD_tbl As DataTable = TR_ChequeRecD.Select_By_RowID(TR_ChequeRecD_ID_)
                If TR_ChequeRecD_tbl.Rows.Count > 0 Then
                    ' The detail row only carries the header link and the cheque and guaranty
                    ' classification. Payer, coffer, amount and bank data come from the header
                    ' read next.
                    TR_ChequeRecH_ID = Validating.GetNumericValue(TR_ChequeRecD_tbl.Rows(0)("TR_ChequeRecH_ID"), -1)

                    TR_Fix_ChequeType_ID = Validating.GetNumericValue(TR_ChequeRecD_tbl.Rows(0)("TR_Fix_ChequeType_ID"), -1)
                    TR_GuarantyType_ID = Validating.GetNumericValue(TR_ChequeRecD_tbl.Rows(0)("TR_GuarantyType_ID"), -1)
                    TR_GuarantyTypeObverse_ID = Validating.GetNumericValue(TR_ChequeRecD_tbl.Rows(0)("TR_GuarantyTypeObverse_ID"), -1)
                Else
                    ' Err_.ErrDesc holds the message for the caller. The GoTo skips the success
                    ' assignment, so the function returns False.
                    Err_.ErrDesc = "عملیات چک دریافتی یافت نشد"
                    GoTo Line1
                End If

                Dim TR_ChequeRecH = New Treasury.TR_ChequeRecH
                Dim TR_ChequeRecH_tbl As DataTable = TR_ChequeRecH.Select_By_RowID(TR_ChequeRecH_ID)
                If TR_ChequeRecH_tbl.Rows.Count > 0 Then
                    GN_Person_ID_Payer = Validating.GetNumericValue(TR_ChequeRecH_tbl.Rows(0)("GN_Person_ID"), -1)
                    TR_Coffer_ID = Validating.GetNumericValue(TR_ChequeRecH_tbl.Rows(0)("TR_Coffer_ID"), -1)
                    ' Amount is the header's Tot column. The same value is used on every line
                    ' below, so all lines of this cheque carry one figure.
                    Amount = Validating.GetNumericValue(TR_ChequeRecH_tbl.Rows(0)("Tot"), -1)

                    BankName = Validating.GetStringValue(TR_ChequeRecH_tbl.Rows(0)("BankName"), "")
                    ShobeName = Validating.GetStringValue(TR_ChequeRecH_tbl.Rows(0)("ShobeName"), "")
                    BankAccountNo = Validating.GetStringValue(TR_ChequeRecH_tbl.Rows(0)("BankAccountNo"), "")
                    Serial = Validating.GetStringValue(TR_ChequeRecH_tbl.Rows(0)("Serial"), "")
                Else
                    Err_.ErrDesc = "چک دریافتی یافت نشد"
                    GoTo Line1
                End If

                '*******************************Get Needed Account Tree
                Dim AC_AccountTree_ForOtherParts = New AC_AccountTree_ForOtherParts
                ' This coffer account is required for every cheque type, because both the type-2
                ' block and the common pair post to it.
                Dim AC_AccountTree_ID_HesabeAsnadeDaryafatenyTazoDoghe As Int64 = AC_AccountTree_ForOtherParts.Get_AC_AccountTree_ID(Enums.AccountTreeType.TR_Coffer, TR_Coffer_ID)
                If AC_AccountTree_ID_HesabeAsnadeDaryafatenyTazoDoghe = -1 Then
                    Err_.ErrDesc = "سر فصل مربوط به اسناد دریافتنی تزد صندوق یافت نشد"
                    GoTo Line1
                End If

                ' This account is looked up for the header's payer as an ordinary person account.
                ' It is required in all cases, because the common pair always posts to it.
                Dim AC_AccountTree_ID_HesabeKolOsulMoeen_HesabKol_Moeen_TafziliMoeen As Int64 = AC_AccountTree_ForOtherParts.Get_AC_AccountTree_ID(Enums.AccountTreeType.GN_Person, GN_Person_ID_Payer)
                If AC_AccountTree_ID_HesabeKolOsulMoeen_HesabKol_Moeen_TafziliMoeen = -1 Then
                    Err_.ErrDesc = "سر فصل مربوط به حسابهای دریافتنی اشخاص یا شرکتها یافت نشد"
                    GoTo Line1
                End If

                ' A missing guaranty account only aborts for guaranty cheques (type 2), because
                ' only the type-2 block uses it. For other types, -1 is kept and never posted.
                Dim AC_AccountTree_ID_EntezamiTazmin As Int64 = AC_AccountTree_ForOtherParts.Get_AC_AccountTree_ID(Enums.AccountTreeType.TR_Fix_Guaranty, TR_GuarantyType_ID)
                If AC_AccountTree_ID_EntezamiTazmin = -1 And TR_Fix_ChequeType_ID = 2 Then
                    Err_.ErrDesc = "سر فصل مربوط به اسناد انتظامی نوع تضمین یافت نشد"
                    GoTo Line1
                End If

                ' This follows the same rule as the guaranty account: it is only needed, and only
                ' checked, when TR_Fix_ChequeType_ID is 2.
                Dim AC_AccountTree_ID_EntezamiTarafHesabe_TarafTazmin As Int64 = AC_AccountTree_ForOtherParts.Get_AC_AccountTree_ID(Enums.AccountTreeType.TR_Fix_GuarantyObverse, TR_GuarantyTypeObverse_ID)
                If AC_AccountTree_ID_EntezamiTarafHesabe_TarafTazmin = -1 And TR_Fix_ChequeType_ID = 2 Then
                    Err_.ErrDesc = "سر فصل مربوط به طرف حساب انتظامی نوع طرف تضمین یافت نشد"
                    GoTo Line1
                End If


                '*********************** AC_AccountFloat_ID 
                Dim GN_Person_ID_Payer_AC_AccountFloat_ID As Int64 = -1
                ' The payer's AC_AccountFloat_ID is optional. If the person row is absent, the
                ' value stays -1 and no error is raised, and -1 is passed to the lines that take
                ' it.
                Dim GN_Person As New General.GN_Person
                Dim GN_Person_tbl As DataTable = GN_Person.Select_By_RowID(GN_Person_ID_Payer)
                If GN_Person_tbl.Rows.Count > 0 Then
                    GN_Person_ID_Payer_AC_AccountFloat_ID = Validating.GetNumericValue(GN_Person_tbl.Rows(0)("AC_AccountFloat_ID"), -1)
                End If

                '****************** Start Inserting in AC_DocH and AC_DocD
                Dim AC_DocD As New AC_DocD(Transaction_, Connection_)
                ' SortInDocH is refreshed before every insert. RowNo counts only the lines added
                ' by this call, starting from 1.
                Dim SortInDocH As Int64 = 0
                Dim RowNo As Integer = 0

                ' Every line produced here carries the same auto-document kind, so all of them can
                ' be traced back to this cheque operation as a group.
                Dim Fix_AutoDoc As Enums.AC_Fix_AutoDoc = Enums.AC_Fix_AutoDoc.AsnadDaryaftCheque
                Dim AC_AccountFloat_ID As String = ""

                ' The same description text goes on every line: a fixed prefix, a guaranty marker
                ' only for type 2, then the serial, bank, branch and account number, each followed
                ' by a space.
                Dim Description As String = ""
                Description = Description + "برگشت چک "
                If TR_Fix_ChequeType_ID = 2 Then
                    Description = Description + "تضمینی "
                End If
                Description = Description & "شماره " & Serial.ToString & " "
                Description = Description & BankName & " "
                Description = Description & ShobeName & " "
                Description = Description & BankAccountNo & " "

                '******************************************************************
                Select Case AutoDocMode_
                    Case AutoDocMode.INSERT
                        '***************MODE INSERT

                        If TR_Fix_ChequeType_ID = 2 Then
                            ' Each line gets its own new identifier string from
                            ' Functions.Get_UniqueIdentifier, a sort position asked from the
                            ' header, and the next RowNo. The three steps are repeated before
                            ' every Insert_.
                            AC_AccountFloat_ID = Functions.Get_UniqueIdentifier.ToString
                            SortInDocH = AC_DocD.Get_New_SortInDocH(AC_DocH_ID_)
                            RowNo = RowNo + 1

                            ' The first pair puts Amount in the first amount argument for the
                            ' guaranty counter-party account, tagged with the payer's float ID. It
                            ' puts Amount in the second argument for the guaranty account, with no
                            ' float ID.
                            If AC_DocD.Insert_(AC_DocH_ID_,
                        AC_AccountTree_ID_EntezamiTarafHesabe_TarafTazmin, GN_Person_ID_Payer_AC_AccountFloat_ID, -1,
                        -1, Enums.GN_Fix_Systems.AmadorPardakht, Amount, 0, SortInDocH,
                        Fix_AutoDoc, TR_ChequeRecD_ID_, RowNo, Description, AC_AccountFloat_ID, True) = False Then
                                ' A failed insert stops at once without touching Err_ here. Lines
                                ' already inserted for this header stay as they are, as far as
                                ' this code is concerned.
                                GoTo Line1
                            End If

                            AC_AccountFloat_ID = Functions.Get_UniqueIdentifier.ToString
                            SortInDocH = AC_DocD.Get_New_SortInDocH(AC_DocH_ID_)
                            RowNo = RowNo + 1
                            If AC_DocD.Insert_(AC_DocH_ID_,
                        AC_AccountTree_ID_EntezamiTazmin, -1, -1,
                        -1, Enums.GN_Fix_Systems.AmadorPardakht, 0, Amount, SortInDocH,
                        Fix_AutoDoc, TR_ChequeRecD_ID_, RowNo, Description, AC_AccountFloat_ID, True) = False Then
                                GoTo Line1
                            End If

                            AC_AccountFloat_ID = Functions.Get_UniqueIdentifier.ToString
                            SortInDocH = AC_DocD.Get_New_SortInDocH(AC_DocH_ID_)
                            RowNo = RowNo + 1
                            ' The second pair of the type-2 block puts Amount in the first
                            ' argument for the coffer account and in the second argument for the
                            ' payer's account. This is the reverse of the common pair below.
                            If AC_DocD.Insert_(AC_DocH_ID_,
                        AC_AccountTree_ID_HesabeAsnadeDaryafatenyTazoDoghe, -1, -1,
                        -1, Enums.GN_Fix_Systems.AmadorPardakht, Amount, 0, SortInDocH,
                        Fix_AutoDoc, TR_ChequeRecD_ID_, RowNo, Description, AC_AccountFloat_ID, True) = False Then
                                GoTo Line1
                            End If

                            AC_AccountFloat_ID = Functions.Get_UniqueIdentifier.ToString
                            SortInDocH = AC_DocD.Get_New_SortInDocH(AC_DocH_ID_)
                            RowNo = RowNo + 1
                            If AC_DocD.Insert_(AC_DocH_ID_,
                        AC_AccountTree_ID_HesabeKolOsulMoeen_HesabKol_Moeen_TafziliMoeen, GN_Person_ID_Payer_AC_AccountFloat_ID, -1,
                        -1, Enums.GN_Fix_Systems.AmadorPardakht, 0, Amount, SortInDocH,
                        Fix_AutoDoc, TR_ChequeRecD_ID_, RowNo, Description, AC_AccountFloat_ID, True) = False Then
                                GoTo Line1
                            End If
                        End If
                        AC_AccountFloat_ID = Functions.Get_UniqueIdentifier.ToString
                        SortInDocH = AC_DocD.Get_New_SortInDocH(AC_DocH_ID_)
                        RowNo = RowNo + 1
                        If AC_DocD.Insert_(AC_DocH_ID_,
                        AC_AccountTree_ID_HesabeKolOsulMoeen_HesabKol_Moeen_TafziliMoeen, GN_Person_ID_Payer_AC_AccountFloat_ID, -1,
                        -1, Enums.GN_Fix_Systems.AmadorPardakht, Amount, 0, SortInDocH,
                        Fix_AutoDoc, TR_ChequeRecD_ID_, RowNo, Description, AC_AccountFloat_ID, True) = False Then
                            GoTo Line1
                        End If

                        AC_AccountFloat_ID = Functions.Get_UniqueIdentifier.ToString
                        SortInDocH = AC_DocD.Get_New_SortInDocH(AC_DocH_ID_)
                        RowNo = RowNo + 1
                        ' The coffer line carries no float ID (-1). Only lines for person accounts
                        ' pass GN_Person_ID_Payer_AC_AccountFloat_ID.
                        If AC_DocD.Insert_(AC_DocH_ID_,
                        AC_AccountTree_ID_HesabeAsnadeDaryafatenyTazoDoghe, -1, -1,
                        -1, Enums.GN_Fix_Systems.AmadorPardakht, 0, Amount, SortInDocH,
                        Fix_AutoDoc, TR_ChequeRecD_ID_, RowNo, Description, AC_AccountFloat_ID, True) = False Then
                            GoTo Line1
                        End If
                    Case AutoDocMode.UPDATE
                        '***************MODE UPDATE

                End Select

                ' This is reached only after every needed insert has returned True, or directly
                ' from UPDATE mode.
                TR_ChequeRecD_2 = True

            Catch ex As Exception
                ' The legacy Err object is read here rather than ex. ErrRutine names this function
                ' so the caller can tell which routine failed.
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = "ERP_DatabaseLayer.Accounting.AC_AutoDoc.TR_ChequeRecD_2"
                End With
            End Try
' This is the shared exit target for every failure path. Nothing runs after it, so the result
' keeps whatever was last assigned.
Line1:
        End Function
        ''' <summary>
        ''' This variant can also file its lines under a receipt/payment header. When
        ''' TR_RecPayH_Mode is True, TR_RecPayH_ID_ supplies the reference ID and the auto-document
        ''' kind. Otherwise the cheque detail ID and a fixed kind are used. It returns False on any
        ''' failed lookup or insert.
        ''' </summary>
        Public Function TR_ChequeRecD_3(ByVal TR_ChequeRecD_ID_ As Int64, ByVal AC_DocH_ID_ As Int64, ByVal AutoDocMode_ As AutoDocMode,
                                        ByVal TR_RecPayH_Mode As Boolean, ByVal TR_RecPayH_ID_ As Int64) As Boolean
            TR_ChequeRecD_3 = False
            Try
                Dim Amount As Decimal = 0
                Dim GN_Person_ID_Payer As Int64 = -1
                Dim TR_Coffer_ID As Int64 = -1
                ' Two people are involved here. GN_Person_ID_CheckRec comes from the detail row
                ' and is the person the cheque goes to. GN_Person_ID_Payer comes from the header
                ' row.
                Dim GN_Person_ID_CheckRec As Int64 = -1

                Dim BankName As String = ""
                Dim ShobeName As String = ""
                Dim BankAccountNo As String = ""

                Dim Serial As String = ""

                Dim TR_Fix_ChequeType_ID As Integer = -1
                Dim TR_GuarantyType_ID As Int64 = -1
                Dim TR_GuarantyTypeObverse_ID As Int64 = -1

                Dim TR_ChequeRecH_ID As Int64 = -1

                ' The default of 1 is overwritten whenever the detail row exists. If that column
                ' cannot be read, the value becomes -1.
                Dim TR_Fix_ChequePayToType_ID As Integer = 1
                Dim AC_AccountTree_ID_Reciever As Int64 = -1
                Dim AC_AccountFloat_ID_Reciever As Int64 = -1

                '************** Get Needed Value
                Dim TR_ChequeRecD = New Treasury.TR_ChequeRecD
                Dim TR_ChequeRecD_tbl As DataTable = TR_ChequeRecD.Select_By_RowID(TR_ChequeRecD_ID_)
                If TR_ChequeRecD_tbl.Rows.Count > 0 Then
                    TR_ChequeRecH_ID = Validating.GetNumericValue(TR_ChequeRecD_tbl.Rows(0)("TR_ChequeRecH_ID"), -1)
                    GN_Person_ID_CheckRec = Validating.GetNumericValue(TR_ChequeRecD_tbl.Rows(0)("GN_Person_ID"), -1)

                    TR_Fix_ChequeType_ID = Validating.GetNumericValue(TR_ChequeRecD_tbl.Rows(0)("TR_Fix_ChequeType_ID"), -1)
                    TR_GuarantyType_ID = Validating.GetNumericValue(TR_ChequeRecD_tbl.Rows(0)("TR_GuarantyType_ID"), -1)
                    TR_GuarantyTypeObverse_ID = Validating.GetNumericValue(TR_ChequeRecD_tbl.Rows(0)("TR_GuarantyTypeObverse_ID"), -1)

                    ' The pay-to type chooses the debit side of the main pair below. Type 1 uses
                    ' the person's payable account. Type 2 uses the receiver account and float ID
                    ' stored directly on the detail row.
                    TR_Fix_ChequePayToType_ID = Validating.GetNumericValue(TR_ChequeRecD_tbl.Rows(0)("TR_Fix_ChequePayToType_ID"), -1)
                    AC_AccountTree_ID_Reciever = Validating.GetNumericValue(TR_ChequeRecD_tbl.Rows(0)("AC_AccountTree_ID_Receiver"), -1)
                    AC_AccountFloat_ID_Reciever = Validating.GetNumericValue(TR_ChequeRecD_tbl.Rows(0)("AC_AccountFloat_ID_Receiver"), -1)
                Else
                    Err_.ErrDesc = "عملیات چک دریافتی یافت نشد"
                    GoTo Line2
                End If

                Dim TR_ChequeRecH = New Treasury.TR_ChequeRecH
                Dim TR_ChequeRecH_tbl As DataTable = TR_ChequeRecH.Select_By_RowID(TR_ChequeRecH_ID)
                If TR_ChequeRecH_tbl.Rows.Count > 0 Then
                    ' The header is only used here for the coffer, amount, bank data and payer.
                    ' The person the cheque goes to was already taken from the detail row.
                    TR_Coffer_ID = Validating.GetNumericValue(TR_ChequeRecH_tbl.Rows(0)("TR_Coffer_ID"), -1)
                    Amount = Validating.GetNumericValue(TR_ChequeRecH_tbl.Rows(0)("Tot"), -1)

                    BankName = Validating.GetStringValue(TR_ChequeRecH_tbl.Rows(0)("BankName"), "")
                    ShobeName = Validating.GetStringValue(TR_ChequeRecH_tbl.Rows(0)("ShobeName"), "")
                    BankAccountNo = Validating.GetStringValue(TR_ChequeRecH_tbl.Rows(0)("BankAccountNo"), "")
                    Serial = Validating.GetStringValue(TR_ChequeRecH_tbl.Rows(0)("Serial"), "")

                    GN_Person_ID_Payer = Validating.GetNumericValue(TR_ChequeRecH_tbl.Rows(0)("GN_Person_ID"), -1)
                Else
                    Err_.ErrDesc = "چک دریافتی یافت نشد"
                    GoTo Line2
                End If

                '*******************************Get Needed Account Tree
                Dim AC_AccountTree_ForOtherParts = New AC_AccountTree_ForOtherParts
                ' The coffer account is required for every cheque type, because it is the credit
                ' side of the main pair for both pay-to types.
                Dim AC_AccountTree_ID_HesabeAsnadeDaryafatenyTazoDoghe As Int64 = AC_AccountTree_ForOtherParts.Get_AC_AccountTree_ID(Enums.AccountTreeType.TR_Coffer, TR_Coffer_ID)
                If AC_AccountTree_ID_HesabeAsnadeDaryafatenyTazoDoghe = -1 Then
                    Err_.ErrDesc = "سر فصل مربوط به اسناد دریافتنی تزد صندوق یافت نشد"
                    GoTo Line2
                End If

                ' This is the payable account of the detail's person. It is only mandatory when
                ' the cheque is paid to a person (pay-to type 1), because type 2 posts to the
                ' receiver account instead.
                Dim AC_AccountTree_ID_HesabeKolOsulMoeen_HesabKol_Moeen_TafziliMoeen As Int64 = AC_AccountTree_ForOtherParts.Get_AC_AccountTree_ID(Enums.AccountTreeType.GN_Person_Payable, GN_Person_ID_CheckRec)
                If AC_AccountTree_ID_HesabeKolOsulMoeen_HesabKol_Moeen_TafziliMoeen = -1 And TR_Fix_ChequePayToType_ID = 1 Then
                    Err_.ErrDesc = "سر فصل مربوط به حسابهای پرداختنی اشخاص یا شرکتها یافت نشد"
                    GoTo Line2
                End If

                ' The guaranty and counter-party accounts are only checked when
                ' TR_Fix_ChequeType_ID is 2, because only the type-2 block posts to them.
                Dim AC_AccountTree_ID_EntezamiTazmin As Int64 = AC_AccountTree_ForOtherParts.Get_AC_AccountTree_ID(Enums.AccountTreeType.TR_Fix_Guaranty, TR_GuarantyType_ID)
                If AC_AccountTree_ID_EntezamiTazmin = -1 And TR_Fix_ChequeType_ID = 2 Then
                    Err_.ErrDesc = "سر فصل مربوط به اسناد انتظامی نوع تضمین یافت نشد"
                    GoTo Line2
                End If

                Dim AC_AccountTree_ID_EntezamiTarafHesabe_TarafTazmin As Int64 = AC_AccountTree_ForOtherParts.Get_AC_AccountTree_ID(Enums.AccountTreeType.TR_Fix_GuarantyObverse, TR_GuarantyTypeObverse_ID)
                If AC_AccountTree_ID_EntezamiTarafHesabe_TarafTazmin = -1 And TR_Fix_ChequeType_ID = 2 Then
                    Err_.ErrDesc = "سر فصل مربوط به طرف حساب انتظامی نوع طرف تضمین یافت نشد"
                    GoTo Line2
                End If

                ' This is the header payer's person account. Only guaranty cheques post to it, so
                ' a -1 here only aborts for type 2.
                Dim AC_AccountTree_ID_HesabeKolOsulMoeen_HesabKol_Moeen_TafziliMoeen_GN_Person_ID_Reciever As Int64 = AC_AccountTree_ForOtherParts.Get_AC_AccountTree_ID(Enums.AccountTreeType.GN_Person, GN_Person_ID_Payer)
                If AC_AccountTree_ID_HesabeKolOsulMoeen_HesabKol_Moeen_TafziliMoeen_GN_Person_ID_Reciever = -1 And TR_Fix_ChequeType_ID = 2 Then
                    Err_.ErrDesc = "سر فصل مربوط به حسابهای دریافتنی اشخاص یا شرکتها یافت نشد"
                    GoTo Line2
                End If
                '*********************** AC_AccountFloat_ID 
                Dim GN_Person_ID_Payer_AC_AccountFloat_ID As Int64 = -1

                Dim GN_Person As New General.GN_Person
                ' The float ID read first belongs to the detail's person, despite its variable
                ' name. It is used on the debit line of the main pair when the pay-to type is 1.
                Dim GN_Person_tbl As DataTable = GN_Person.Select_By_RowID(GN_Person_ID_CheckRec)
                If GN_Person_tbl.Rows.Count > 0 Then
                    GN_Person_ID_Payer_AC_AccountFloat_ID = Validating.GetNumericValue(GN_Person_tbl.Rows(0)("AC_AccountFloat_ID"), -1)
                End If

                Dim GN_Person_ID_Reciever_AC_AccountFloat_ID As Int64 = -1
                ' The same GN_Person object is reused to read the header payer's float ID. The
                ' type-2 guaranty lines use that ID.
                GN_Person_tbl = Nothing
                GN_Person_tbl = GN_Person.Select_By_RowID(GN_Person_ID_Payer)
                If GN_Person_tbl.Rows.Count > 0 Then
                    GN_Person_ID_Reciever_AC_AccountFloat_ID = Validating.GetNumericValue(GN_Person_tbl.Rows(0)("AC_AccountFloat_ID"), -1)
                End If
                '***************************For RecPayH Description
                Dim Fix_AutoDoc As Enums.AC_Fix_AutoDoc = 0
                ' These defaults stay in place when TR_RecPayH_Mode is False or the
                ' receipt/payment row is not found.
                Dim RecPay_DocNo As Int64 = -1
                Dim TR_Fix_RecPayType_ID As Int32 = -1
                Dim TR_Fix_RecPayHType_ID As Int32 = -1

                ' In receipt/payment mode, the header's type picks the auto-document kind. If the
                ' row is missing, the type stays -1, no case matches, and Fix_AutoDoc keeps 0.
                If TR_RecPayH_Mode = True Then
                    Dim TR_RecPayH = New Treasury.TR_RecPayH
                    Dim TR_RecPayH_tbl As DataTable = TR_RecPayH.Select_By_RowID(TR_RecPayH_ID_)
                    If TR_RecPayH_tbl.Rows.Count > 0 Then
                        RecPay_DocNo = Validating.GetNumericValue(TR_RecPayH_tbl.Rows(0)("DocNo"), -1)
                        TR_Fix_RecPayType_ID = Validating.GetNumericValue(TR_RecPayH_tbl.Rows(0)("TR_Fix_RecPayType_ID"), -1)
                        TR_Fix_RecPayHType_ID = Validating.GetNumericValue(TR_RecPayH_tbl.Rows(0)("TR_Fix_RecPayHType_ID"), -1)
                    End If

                    Select Case TR_Fix_RecPayType_ID
                        Case Enums.TR_Fix_RecPayType.پرداخت
                            Dim Description_RecPayH As String = "اعلامیه پرداخت شماره " & RecPay_DocNo.ToString & " "
                            Fix_AutoDoc = Enums.AC_Fix_AutoDoc.EALAMIEPardakht
                        Case Enums.TR_Fix_RecPayType.دریافت
                            Dim Description_RecPayH As String = "رسید دریافت شماره " & RecPay_DocNo.ToString & " "
                            Fix_AutoDoc = Enums.AC_Fix_AutoDoc.ResidDaryaft
                    End Select
                End If

                '****************** Start Inserting in AC_DocH and AC_DocD
                Dim AC_DocD As New AC_DocD(Transaction_, Connection_)
                Dim SortInDocH As Int64 = 0
                Dim RowNo As Integer = 0

                ' Outside receipt/payment mode, Fix_AutoDoc is always set here. Inside it, the
                ' value chosen above is left alone.
                If TR_RecPayH_Mode = False Then
                    Fix_AutoDoc = Enums.AC_Fix_AutoDoc.AsnadDaryaftCheque_Vagozari
                End If
                Dim AC_AccountFloat_ID As String = ""


                ' The description uses its own fixed prefix, then the same guaranty marker,
                ' serial, bank, branch and account number layout as TR_ChequeRecD_2.
                Dim Description As String = ""
                Description = Description & "واگذاری چک "
                If TR_Fix_ChequeType_ID = 2 Then
                    Description = Description & "تضمینی "
                End If
                Description = Description & "شماره " & Serial.ToString & " "
                Description = Description & BankName & " "
                Description = Description & ShobeName & " "
                Description = Description & BankAccountNo & " "

                '*********** For Fix_RefID
                Dim Fix_RefID As Int64 = -1
                ' Every line's reference ID points at the receipt/payment header in that mode, and
                ' at the cheque detail otherwise. The same choice holds for all lines of the call.
                If TR_RecPayH_Mode = True Then
                    Fix_RefID = TR_RecPayH_ID_
                Else
                    Fix_RefID = TR_ChequeRecD_ID_
                End If

                '******************************************************************
                Select Case AutoDocMode_
                    Case AutoDocMode.INSERT
                        '***************MODE INSERT

                        If TR_Fix_ChequeType_ID = 2 Then
                            AC_AccountFloat_ID = Functions.Get_UniqueIdentifier.ToString
                            SortInDocH = AC_DocD.Get_New_SortInDocH(AC_DocH_ID_)
                            RowNo = RowNo + 1

                            ' The guaranty counter-party account takes Amount in the first
                            ' argument, and the guaranty account takes it in the second. This is
                            ' the same first pair as in TR_ChequeRecD_2.
                            If AC_DocD.Insert_(AC_DocH_ID_,
                        AC_AccountTree_ID_EntezamiTarafHesabe_TarafTazmin, GN_Person_ID_Reciever_AC_AccountFloat_ID, -1,
                        -1, Enums.GN_Fix_Systems.AmadorPardakht, Amount, 0, SortInDocH,
                        Fix_AutoDoc, Fix_RefID, RowNo, Description, AC_AccountFloat_ID, True) = False Then
                                GoTo Line2
                            End If

                            AC_AccountFloat_ID = Functions.Get_UniqueIdentifier.ToString
                            SortInDocH = AC_DocD.Get_New_SortInDocH(AC_DocH_ID_)
                            RowNo = RowNo + 1
                            If AC_DocD.Insert_(AC_DocH_ID_,
                        AC_AccountTree_ID_EntezamiTazmin, -1, -1,
                        -1, Enums.GN_Fix_Systems.AmadorPardakht, 0, Amount, SortInDocH,
                        Fix_AutoDoc, Fix_RefID, RowNo, Description, AC_AccountFloat_ID, True) = False Then
                                GoTo Line2
                            End If

                            AC_AccountFloat_ID = Functions.Get_UniqueIdentifier.ToString
                            SortInDocH = AC_DocD.Get_New_SortInDocH(AC_DocH_ID_)
                            RowNo = RowNo + 1
                            ' The coffer account takes Amount in the first argument, and the
                            ' header payer's person account takes it in the second, which balances
                            ' the coffer line of the main pair.
                            If AC_DocD.Insert_(AC_DocH_ID_,
                        AC_AccountTree_ID_HesabeAsnadeDaryafatenyTazoDoghe, -1, -1,
                        -1, Enums.GN_Fix_Systems.AmadorPardakht, Amount, 0, SortInDocH,
                        Fix_AutoDoc, Fix_RefID, RowNo, Description, AC_AccountFloat_ID, True) = False Then
                                GoTo Line2
                            End If

                            AC_AccountFloat_ID = Functions.Get_UniqueIdentifier.ToString
                            SortInDocH = AC_DocD.Get_New_SortInDocH(AC_DocH_ID_)
                            RowNo = RowNo + 1
                            If AC_DocD.Insert_(AC_DocH_ID_,
                        AC_AccountTree_ID_HesabeKolOsulMoeen_HesabKol_Moeen_TafziliMoeen_GN_Person_ID_Reciever, GN_Person_ID_Reciever_AC_AccountFloat_ID, -1,
                        -1, Enums.GN_Fix_Systems.AmadorPardakht, 0, Amount, SortInDocH,
                        Fix_AutoDoc, Fix_RefID, RowNo, Description, AC_AccountFloat_ID, True) = False Then
                                GoTo Line2
                            End If
                        End If
                        Dim AC_AccountTree_ID_Debt_HesabeKolOsulMoeen_HesabKol_Moeen_TafziliMoeen As Int64 = -1
                        Dim AC_AccountTree_ID_Credit_HesabeKolOsulMoeen_HesabKol_Moeen_TafziliMoeen As Int64 = -1
                        ' For pay-to type 1, the main pair debits the detail person's payable
                        ' account with that person's float ID. For type 2, the receiver account
                        ' from the detail row is used, and its float ID replaces the person's.
                        If TR_Fix_ChequePayToType_ID = 1 Then
                            AC_AccountTree_ID_Debt_HesabeKolOsulMoeen_HesabKol_Moeen_TafziliMoeen = AC_AccountTree_ID_HesabeKolOsulMoeen_HesabKol_Moeen_TafziliMoeen
                            AC_AccountTree_ID_Credit_HesabeKolOsulMoeen_HesabKol_Moeen_TafziliMoeen = AC_AccountTree_ID_HesabeAsnadeDaryafatenyTazoDoghe
                        ElseIf TR_Fix_ChequePayToType_ID = 2 Then
                            AC_AccountTree_ID_Debt_HesabeKolOsulMoeen_HesabKol_Moeen_TafziliMoeen = AC_AccountTree_ID_Reciever
                            AC_AccountTree_ID_Credit_HesabeKolOsulMoeen_HesabKol_Moeen_TafziliMoeen = AC_AccountTree_ID_HesabeAsnadeDaryafatenyTazoDoghe
                            GN_Person_ID_Payer_AC_AccountFloat_ID = AC_AccountFloat_ID_Reciever
                        End If

                        AC_AccountFloat_ID = Functions.Get_UniqueIdentifier.ToString
                        SortInDocH = AC_DocD.Get_New_SortInDocH(AC_DocH_ID_)
                        RowNo = RowNo + 1
                        If AC_DocD.Insert_(AC_DocH_ID_,
                AC_AccountTree_ID_Debt_HesabeKolOsulMoeen_HesabKol_Moeen_TafziliMoeen, GN_Person_ID_Payer_AC_AccountFloat_ID, -1,
                -1, Enums.GN_Fix_Systems.AmadorPardakht, Amount, 0, SortInDocH,
                Fix_AutoDoc, Fix_RefID, RowNo, Description, AC_AccountFloat_ID, True) = False Then
                            GoTo Line2
                        End If

                        AC_AccountFloat_ID = Functions.Get_UniqueIdentifier.ToString
                        SortInDocH = AC_DocD.Get_New_SortInDocH(AC_DocH_ID_)
                        RowNo = RowNo + 1
                        ' The credit line posts to the coffer account with no float ID, for either
                        ' pay-to type.
                        If AC_DocD.Insert_(AC_DocH_ID_,
                AC_AccountTree_ID_Credit_HesabeKolOsulMoeen_HesabKol_Moeen_TafziliMoeen, -1, -1,
                        -1, Enums.GN_Fix_Systems.AmadorPardakht, 0, Amount, SortInDocH,
                        Fix_AutoDoc, Fix_RefID, RowNo, Description, AC_AccountFloat_ID, True) = False Then
                            GoTo Line2
                        End If
                    Case AutoDocMode.UPDATE
                        '***************MODE UPDATE

                End Select

                ' Success is only reported after the last insert in INSERT mode, or directly in
                ' UPDATE mode.
                TR_ChequeRecD_3 = True

            Catch ex As Exception
                ' As in TR_ChequeRecD_2, the legacy Err object fills Err_, with this function's
                ' routine name so the failure can be traced.
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = "ERP_DatabaseLayer.Accounting.AC_AutoDoc.TR_ChequeRecD_3"
                End With
            End Try
' This is the exit target for every failure in TR_ChequeRecD_3. Jumping here skips the success
' assignment, so the function returns False.
Line2:
        End Function
    End Class
End Namespace
