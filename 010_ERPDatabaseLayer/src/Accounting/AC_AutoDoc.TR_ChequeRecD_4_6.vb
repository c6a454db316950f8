' Builds the automatic accounting voucher rows for three operations on a received cheque detail
' row, writing balanced debit and credit pairs into an existing voucher header through AC_DocD.
' Each method loads the detail row, then its cheque header for the amount, coffer and bank text.
' It resolves account headings with AC_AccountTree_ForOtherParts.Get_AC_AccountTree_ID and stops
' before any insert when a required heading comes back -1. Rows get a fresh SortInDocH_ each and a
' SortInDocD_ counter from 1, all tagged with the Treasury system, an AC_Fix_AutoDoc kind and a
' source id. Failures return False and leave the reason in PublicVariables.Err_, and only INSERT
' mode writes rows.
Option Strict On
Imports System.Data.SqlClient
Imports ERP_Common
Imports WelmeviaLibrary.WelmeviaValidation
Imports ERP_DatabaseLayer.General

Namespace Accounting
Partial Public Class AC_AutoDoc

    ''' <summary>
    ''' Writes the voucher rows for the detail row's cheque. For cheque type 2 it first posts two
    ''' extra pairs, then for every type it debits the kind 7 heading of the detail row's bank
    ''' account and credits the coffer heading. With Tot_ = 500 and type 2 that is six rows,
    ''' SortInDocD_ 1 to 6, totalling 1500 on each side. Any other type gives two rows of 500.
    ''' Returns True only when every lookup and insert succeeds.
    ''' </summary>
    Public Function TR_ChequeRecD_4(ByVal TR_ChequeRecD_ID_ As Long, ByVal AC_DocH_ID_ As Long, ByVal AutoDocMode_ As AutoDocMode, ByVal TR_RecPayH_Mode As Boolean, ByVal TR_RecPayH_ID_ As Long) As Boolean
        ' Starting as False makes every Exit Function, GoTo Err_Section and caught exception
        ' return False; only the assignment at the end of the Try sets True.
        TR_ChequeRecD_4 = False
        Try

            Dim Tot_ As Decimal = 0
            Dim Coffer_ID_ As Long = -1
            Dim GN_Bank_ID_ As Long = -1
            Dim BankAccount_ID_ As Long = -1
            Dim TR_ChequeRecH_ID_ As Long = -1
            Dim AC_AccountFloat_ID_ As Long = -1
            Dim BankName_ As String = ""
            Dim ShobeName_ As String = ""
            Dim BankAccountNo_ As String = ""
            Dim No_ As String = ""
            Dim TR_Fix_ChequeType_ID_ As Integer = -1
            Dim TR_GuarantyType_ID_ As Long = -1
            Dim TR_GuarantyTypeObverse_ID_ As Long = -1
            Dim TR_ChequeRecH_ID_temp_ As Long = -1

            Dim TR_ChequeRecD_ As New Treasury.TR_ChequeRecD()
            ' Only the first row of the result is read. An empty result sets an error description
            ' and leaves before any heading lookup.
            Dim dt_TR_ChequeRecD As DataTable = TR_ChequeRecD_.Select_By_RowID(TR_ChequeRecD_ID_)
            If dt_TR_ChequeRecD.Rows.Count > 0 Then
                ' The -1 given to GetNumericValue is the fallback for these ids, so a null header
                ' id leads to a header lookup by -1 and, if that finds nothing, to the second
                ' error exit.
                TR_ChequeRecH_ID_temp_ = Convert.ToInt64(Validating.GetNumericValue(dt_TR_ChequeRecD.Rows(0)("TR_ChequeRecH_ID"), -1))
                BankAccount_ID_ = Convert.ToInt64(Validating.GetNumericValue(dt_TR_ChequeRecD.Rows(0)("TR_BankAccount_ID"), -1))

                ' The cheque type decides below whether the four extra rows are posted and whether
                ' the kind 8, 9 and 3 headings are mandatory.
                TR_Fix_ChequeType_ID_ = Convert.ToInt32(Validating.GetNumericValue(dt_TR_ChequeRecD.Rows(0)("TR_Fix_ChequeType_ID"), -1))
                TR_GuarantyType_ID_ = Convert.ToInt64(Validating.GetNumericValue(dt_TR_ChequeRecD.Rows(0)("TR_GuarantyType_ID"), -1))
                TR_GuarantyTypeObverse_ID_ = Convert.ToInt64(Validating.GetNumericValue(dt_TR_ChequeRecD.Rows(0)("TR_GuarantyTypeObverse_ID"), -1))
            Else
                PublicVariables.Err_.ErrDesc = "عملیات چک دریافتی یافت نشد"
                Exit Function
            End If
            Dim TR_ChequeRecH_ As New Treasury.TR_ChequeRecH()
            Dim dt_TR_ChequeRecH As DataTable = TR_ChequeRecH_.Select_By_RowID(TR_ChequeRecH_ID_temp_)
            If dt_TR_ChequeRecH.Rows.Count > 0 Then
                Coffer_ID_ = Convert.ToInt64(Validating.GetNumericValue(dt_TR_ChequeRecH.Rows(0)("TR_Coffer_ID"), -1))
                ' A null Tot falls back to -1, and that value is what the rows below would post as
                ' the amount.
                Tot_ = Validating.GetNumericValue(dt_TR_ChequeRecH.Rows(0)("Tot"), -1)


                BankName_ = Validating.GetStringValue(dt_TR_ChequeRecH.Rows(0)("BankName"), "")
                ShobeName_ = Validating.GetStringValue(dt_TR_ChequeRecH.Rows(0)("ShobeName"), "")
                BankAccountNo_ = Validating.GetStringValue(dt_TR_ChequeRecH.Rows(0)("BankAccountNo"), "")
                No_ = Validating.GetStringValue(dt_TR_ChequeRecH.Rows(0)("Serial"), "")

                ' The header's GN_Person_ID is kept in AC_AccountFloat_ID_. It is the key for
                ' heading lookup kind 3 and for the GN_Person row read further down.
                AC_AccountFloat_ID_ = Convert.ToInt64(Validating.GetNumericValue(dt_TR_ChequeRecH.Rows(0)("GN_Person_ID"), -1))
            Else
                PublicVariables.Err_.ErrDesc = "چک دریافتی یافت نشد"
                Exit Function
            End If

            Dim AC_AccountTree_ForOtherParts_ = New AC_AccountTree_ForOtherParts()
            ' Get_AC_AccountTree_ID takes a lookup kind and a record id and gives -1 when no
            ' heading is found. The kind 6 heading, keyed by the coffer, is used for every cheque
            ' type, so it is always required.
            Dim AC_AccountTree_ID As Long = AC_AccountTree_ForOtherParts_.Get_AC_AccountTree_ID(6, Coffer_ID_)
            If AC_AccountTree_ID = -1 Then
                PublicVariables.Err_.ErrDesc = "سر فصل مربوط به اسناد دریافتنی تزد صندوق یافت نشد"
                Exit Function
            End If
            ' Kind 7 is keyed by the bank account from the detail row. It is always required
            ' because the final pair is posted for every cheque type.
            Dim AC_AccountTree_ID_drj_vosol As Long = AC_AccountTree_ForOtherParts_.Get_AC_AccountTree_ID(7, BankAccount_ID_)
            If AC_AccountTree_ID_drj_vosol = -1 Then
                PublicVariables.Err_.ErrDesc = "سر فصل مربوط به اسناد دریافتنی در جریان وصول حساب بانکی یافت نشد"
                Exit Function
            End If

            ' Kinds 8, 9 and 3 are looked up for every cheque, but a -1 result stops the method
            ' only for type 2, the one type whose rows use them. For other types the -1 values go
            ' unused.
            Dim AC_AccountTree_ID_Ent_Guarantr As Long = AC_AccountTree_ForOtherParts_.Get_AC_AccountTree_ID(8, TR_GuarantyType_ID_)
            If AC_AccountTree_ID_Ent_Guarantr = -1 And TR_Fix_ChequeType_ID_ = 2 Then
                PublicVariables.Err_.ErrDesc = "سر فصل مربوط به اسناد انتظامی نوع تضمین یافت نشد"
                Exit Function
            End If
            Dim AC_AccountTree_ID_Ent_GuarantrObverse As Long = AC_AccountTree_ForOtherParts_.Get_AC_AccountTree_ID(9, TR_GuarantyTypeObverse_ID_)
            If AC_AccountTree_ID_Ent_GuarantrObverse = -1 And TR_Fix_ChequeType_ID_ = 2 Then
                PublicVariables.Err_.ErrDesc = "سر فصل مربوط به طرف حساب انتظامی نوع طرف تضمین یافت نشد"
                Exit Function
            End If
            Dim AC_AccountTree_ForOtherParts_ID As Long = AC_AccountTree_ForOtherParts_.Get_AC_AccountTree_ID(3, AC_AccountFloat_ID_)
            If AC_AccountTree_ForOtherParts_ID = -1 And TR_Fix_ChequeType_ID_ = 2 Then
                PublicVariables.Err_.ErrDesc = "سر فصل مربوط به حسابهای دریافتنی اشخاص یا شرکتها یافت نشد"
                Exit Function
            End If

            ' GN_Person_ID_ takes the person row's AC_AccountFloat_ID column, not the person id
            ' itself. It stays -1 when no person row exists and is passed as the float on the
            ' first and fourth type 2 rows.
            Dim GN_Person_ID_ As Long = -1
            Dim GN_Person_ As New General.GN_Person()
            Dim dt_person As DataTable = GN_Person_.Select_By_RowID(AC_AccountFloat_ID_)
            If dt_person.Rows.Count > 0 Then
                GN_Person_ID_ = Convert.ToInt64(Validating.GetNumericValue(dt_person.Rows(0)("AC_AccountFloat_ID"), -1))
            End If


            ' Nothing gives the enum its zero value. It is replaced below by the TR_RecPayH type
            ' in RecPayH mode, or by TR_ChequeRecD_4 otherwise. A TR_Fix_RecPayType_ID other than
            ' 1 or 2, such as -1 when no TR_RecPayH row is found, leaves the zero value in place.
            Dim AC_Fix_AutoDoc_ As ERP_Common.Enums.AC_Fix_AutoDoc = Nothing
            Dim DocNo_ As Long = -1
            Dim TR_Fix_RecPayType_ID As Integer = -1
            Dim TR_Fix_RecPayHType_ID As Integer = -1
            ' In RecPayH mode the kind recorded on the rows follows the TR_RecPayH header's
            ' TR_Fix_RecPayType_ID: 1 maps to TR_RecPayH_1 and 2 to TR_RecPayH_2.
            If TR_RecPayH_Mode = True Then

                Dim TR_RecPayH_ As New Treasury.TR_RecPayH()
                Dim dt_TR_RecPayH_ As DataTable = TR_RecPayH_.Select_By_RowID(TR_RecPayH_ID_)
                If dt_TR_RecPayH_.Rows.Count > 0 Then
                    DocNo_ = Convert.ToInt64(Validating.GetNumericValue(dt_TR_RecPayH_.Rows(0)("DocNo"), -1))
                    TR_Fix_RecPayType_ID = Convert.ToInt32(Validating.GetNumericValue(dt_TR_RecPayH_.Rows(0)("TR_Fix_RecPayType_ID"), -1))
                    TR_Fix_RecPayHType_ID = Convert.ToInt32(Validating.GetNumericValue(dt_TR_RecPayH_.Rows(0)("TR_Fix_RecPayHType_ID"), -1))
                End If
                Select Case TR_Fix_RecPayType_ID
                    Case 1 '*** رسید دریافت 
                        Dim Note As String = "رسید دریافت شماره " + DocNo_.ToString + " "

                        AC_Fix_AutoDoc_ = Enums.AC_Fix_AutoDoc.TR_RecPayH_1

                    Case 2 '*** رسید پرداخت 
                        Dim Note As String = "اعلامیه پرداخت شماره " + DocNo_.ToString + " "

                        AC_Fix_AutoDoc_ = Enums.AC_Fix_AutoDoc.TR_RecPayH_2

                End Select
            End If
            ' AC_DocD is built on the class's Transaction_ and Connection_, so every row of this
            ' call is written through the same pair.
            Dim AC_DocD_ = New AC_DocD(Transaction_, Connection_)
            ' SortInDocD_ numbers the rows this call writes, starting from 1. SortInDocH_ is
            ' fetched again before each insert.
            Dim SortInDocH_ As Long = 0
            Dim SortInDocD_ As Integer = 0
            If TR_RecPayH_Mode = False Then AC_Fix_AutoDoc_ = Enums.AC_Fix_AutoDoc.TR_ChequeRecD_4
            Dim UID_ As String = ""
            Dim Note_ As String = ""

            ' One note is built from the cheque serial, BankName_, ShobeName_ and BankAccountNo_,
            ' each followed by a space, and the same note goes on every row. Type 2 adds one extra
            ' word before the serial.
            Note_ = Note_ + "به حساب خواباندن چک "
            If TR_Fix_ChequeType_ID_ = 2 Then Note_ = Note_ + "تضمینی "
            Note_ = Note_ + "شماره " + No_.ToString + " "
            Note_ = Note_ + BankName_ + " "
            Note_ = Note_ + ShobeName_ + " "
            Note_ = Note_ + BankAccountNo_ + " "

            ' In RecPayH mode the rows are tied to the TR_RecPayH header id, otherwise to the
            ' detail row, matching the AC_Fix_AutoDoc_ kind chosen above.
            Dim TR_ChequeRecD_ID_for_sarchashm As Long = -1
            If TR_RecPayH_Mode = True Then
                TR_ChequeRecD_ID_for_sarchashm = TR_RecPayH_ID_
            Else
                TR_ChequeRecD_ID_for_sarchashm = TR_ChequeRecD_ID_
            End If


            Select Case AutoDocMode_
                Case AutoDocMode.INSERT
                    ' Type 2 posts two balanced pairs before the common pair. First the kind 9
                    ' heading is debited with the person's float against the kind 8 heading. Then
                    ' the coffer heading is debited against the kind 3 heading, which carries the
                    ' person's float.
                    If TR_Fix_ChequeType_ID_ = 2 Then

                        '****** سرفصل حساب بانک 
                        UID_ = Functions.Get_UniqueIdentifier.ToString
                        ' Each row asks Get_New_SortInDocH again after the previous insert,
                        ' instead of reusing one value for the whole call.
                        SortInDocH_ = AC_DocD_.Get_New_SortInDocH(AC_DocH_ID_)
                        SortInDocD_ += 1
                        ' When any insert reports False the method jumps to Err_Section and
                        ' returns False. Rows inserted before that point are not removed by this
                        ' method.
                        If AC_DocD_.Insert_(AC_DocH_ID_, AC_AccountTree_ID_Ent_GuarantrObverse, _
                            GN_Person_ID_, -1, -1, ERP_Common.Enums.GN_Fix_Systems.Treasury, _
                          Tot_, 0, SortInDocH_, AC_Fix_AutoDoc_, TR_ChequeRecD_ID_for_sarchashm, _
                            SortInDocD_, Note_, UID_, True) = False Then GoTo Err_Section

                        '****** زیر گروه حساب جاری 
                        UID_ = Functions.Get_UniqueIdentifier.ToString
                        SortInDocH_ = AC_DocD_.Get_New_SortInDocH(AC_DocH_ID_)
                        SortInDocD_ += 1
                        If AC_DocD_.Insert_(AC_DocH_ID_, AC_AccountTree_ID_Ent_Guarantr, _
                            -1, -1, -1, ERP_Common.Enums.GN_Fix_Systems.Treasury, _
                            0, Tot_, SortInDocH_, AC_Fix_AutoDoc_, TR_ChequeRecD_ID_for_sarchashm, _
                            SortInDocD_, Note_, UID_, True) = False Then GoTo Err_Section

                        '****** سرفصل حساب بانک 
                        UID_ = Functions.Get_UniqueIdentifier.ToString
                        SortInDocH_ = AC_DocD_.Get_New_SortInDocH(AC_DocH_ID_)
                        SortInDocD_ += 1
                        ' The coffer heading is debited here and credited in the last common row,
                        ' so for type 2 it nets to zero across the voucher.
                        If AC_DocD_.Insert_(AC_DocH_ID_, AC_AccountTree_ID, _
                            -1, -1, -1, ERP_Common.Enums.GN_Fix_Systems.Treasury, _
                          Tot_, 0, SortInDocH_, AC_Fix_AutoDoc_, TR_ChequeRecD_ID_for_sarchashm, _
                            SortInDocD_, Note_, UID_, True) = False Then GoTo Err_Section

                        '****** زیر گروه حساب جاری 
                        UID_ = Functions.Get_UniqueIdentifier.ToString
                        SortInDocH_ = AC_DocD_.Get_New_SortInDocH(AC_DocH_ID_)
                        SortInDocD_ += 1
                        If AC_DocD_.Insert_(AC_DocH_ID_, _
                           AC_AccountTree_ForOtherParts_ID, GN_Person_ID_, -1, -1, _
                           ERP_Common.Enums.GN_Fix_Systems.Treasury, 0, Tot_, SortInDocH_, _
                          AC_Fix_AutoDoc_, TR_ChequeRecD_ID_for_sarchashm, SortInDocD_, Note_, UID_, True) = False Then GoTo Err_Section

                    End If

                    '****** سرفصل حساب بانک 
                    UID_ = Functions.Get_UniqueIdentifier.ToString
                    ' The common pair for every cheque type debits the kind 7 heading of the bank
                    ' account and credits the coffer heading by Tot_. Without type 2 these are
                    ' rows 1 and 2; with type 2 they are rows 5 and 6.
                    SortInDocH_ = AC_DocD_.Get_New_SortInDocH(AC_DocH_ID_)
                    SortInDocD_ += 1
                    If AC_DocD_.Insert_(AC_DocH_ID_, AC_AccountTree_ID_drj_vosol, _
                           -1, -1, -1, ERP_Common.Enums.GN_Fix_Systems.Treasury, _
                          Tot_, 0, SortInDocH_, AC_Fix_AutoDoc_, TR_ChequeRecD_ID_for_sarchashm, _
                          SortInDocD_, Note_, UID_, True) = False Then GoTo Err_Section
                    '****** زیر گروه حساب جاری 
                    UID_ = Functions.Get_UniqueIdentifier.ToString
                    SortInDocH_ = AC_DocD_.Get_New_SortInDocH(AC_DocH_ID_)
                    SortInDocD_ += 1
                    If AC_DocD_.Insert_(AC_DocH_ID_, AC_AccountTree_ID, _
                            -1, -1, -1, ERP_Common.Enums.GN_Fix_Systems.Treasury, _
                       0, Tot_, SortInDocH_, AC_Fix_AutoDoc_, TR_ChequeRecD_ID_for_sarchashm, _
                        SortInDocD_, Note_, UID_, True) = False Then GoTo Err_Section


                ' UPDATE writes nothing, yet the method still reaches the True assignment below.
                Case AutoDocMode.UPDATE

            End Select

            ' Reached only when every required heading was found and every insert returned True.
            TR_ChequeRecD_4 = True
        Catch ex As Exception
            ' Err.Description and Err.Number hold the values from the caught exception. The fixed
            ' routine name identifies this method in PublicVariables.Err_.
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = CType(Err.Number, String)
            PublicVariables.Err_.ErrRutine = "ERP_DatabaseLayer.Accounting.AC_AutoDoc.TR_ChequeRecD_4"
        End Try
' Every failed insert jumps here. The label adds nothing, so those paths return the False set at
' the start.
Err_Section:
    End Function
    ''' <summary>
    ''' Posts the entries for taking back a handed-over received cheque into voucher AC_DocH_ID_,
    ''' the reverse of TR_ChequeRecD_3. It debits the coffer heading and credits either the payable
    ''' heading of the detail row's person or a chosen receiver's heading.
    ''' Returns False on any missing record, missing heading or failed insert. UPDATE mode writes
    ''' nothing.
    ''' </summary>
    Public Function TR_ChequeRecD_5(ByVal TR_ChequeRecD_ID_ As Long, ByVal AC_DocH_ID_ As Long, ByVal AutoDocMode_ As AutoDocMode, ByVal TR_RecPayH_Mode As Boolean, ByVal TR_RecPayH_ID_ As Long) As Boolean
        ' False until the last line of the Try, as in TR_ChequeRecD_4.
        TR_ChequeRecD_5 = False
        Try

            Dim Tot_ As Decimal = 0
            Dim Coffer_ID_ As Long = -1
            Dim GN_Bank_ID_ As Long = -1
            Dim AC_AccountFloat_ID_ As Long = -1
            Dim BankName_ As String = ""
            Dim ShobeName_ As String = ""
            Dim BankAccountNo_ As String = ""
            Dim No_ As String = ""
            Dim TR_Fix_ChequePayToType_ID_ As Integer = 1
            Dim AC_AccountTree_ID_Receiver As Long = -1
            Dim AC_AccountFloat_ID_Receiver As Long = -1
            Dim TR_ChequeRecH_ID_ As Long = -1

            Dim TR_ChequeRecD_ As New Treasury.TR_ChequeRecD()
            Dim dt_TR_ChequeRecD As DataTable = TR_ChequeRecD_.Select_By_RowID(TR_ChequeRecD_ID_)
            If dt_TR_ChequeRecD.Rows.Count > 0 Then
                TR_ChequeRecH_ID_ = Convert.ToInt64(Validating.GetNumericValue(dt_TR_ChequeRecD.Rows(0)("TR_ChequeRecH_ID"), -1))
                ' Unlike TR_ChequeRecD_4, the person comes from the detail row, not from the
                ' cheque header.
                AC_AccountFloat_ID_ = Convert.ToInt64(Validating.GetNumericValue(dt_TR_ChequeRecD.Rows(0)("GN_Person_ID"), -1))

                ' Pay-to type 1 takes the cheque back from that person. Type 2 credits the receiver
                ' heading and float stored on the detail row.
                TR_Fix_ChequePayToType_ID_ = Convert.ToInt32(Validating.GetNumericValue(dt_TR_ChequeRecD.Rows(0)("TR_Fix_ChequePayToType_ID"), -1))
                ' Both receiver values fall back to -1 when empty and are used only for pay-to
                ' type 2.
                AC_AccountTree_ID_Receiver = Convert.ToInt64(Validating.GetNumericValue(dt_TR_ChequeRecD.Rows(0)("AC_AccountTree_ID_Receiver"), -1))
                AC_AccountFloat_ID_Receiver = Convert.ToInt64(Validating.GetNumericValue(dt_TR_ChequeRecD.Rows(0)("AC_AccountFloat_ID_Receiver"), -1))
            Else
                PublicVariables.Err_.ErrDesc = "عملیات چک دریافتی یافت نشد"
                Exit Function
            End If
            Dim TR_ChequeRecH_ As New Treasury.TR_ChequeRecH()
            Dim dt_TR_ChequeRecH As DataTable = TR_ChequeRecH_.Select_By_RowID(TR_ChequeRecH_ID_)
            If dt_TR_ChequeRecH.Rows.Count > 0 Then
                Coffer_ID_ = Convert.ToInt64(Validating.GetNumericValue(dt_TR_ChequeRecH.Rows(0)("TR_Coffer_ID"), -1))
                ' The amount comes from the cheque header, and a null Tot falls back to -1.
                Tot_ = Validating.GetNumericValue(dt_TR_ChequeRecH.Rows(0)("Tot"), -1)


                BankName_ = Validating.GetStringValue(dt_TR_ChequeRecH.Rows(0)("BankName"), "")
                ShobeName_ = Validating.GetStringValue(dt_TR_ChequeRecH.Rows(0)("ShobeName"), "")
                BankAccountNo_ = Validating.GetStringValue(dt_TR_ChequeRecH.Rows(0)("BankAccountNo"), "")
                No_ = Validating.GetStringValue(dt_TR_ChequeRecH.Rows(0)("Serial"), "")

            Else
                PublicVariables.Err_.ErrDesc = "چک دریافتی یافت نشد"
                Exit Function
            End If

            Dim AC_AccountTree_ForOtherParts_ = New AC_AccountTree_ForOtherParts()
            ' The kind 6 coffer heading is the debit side for both pay-to types, so it is required
            ' whichever type the row has.
            Dim AC_AccountTree_ID As Long = AC_AccountTree_ForOtherParts_.Get_AC_AccountTree_ID(6, Coffer_ID_)
            If AC_AccountTree_ID = -1 Then
                PublicVariables.Err_.ErrDesc = "سر فصل مربوط به اسناد دریافتنی تزد صندوق یافت نشد"
                Exit Function
            End If

            ' Kind 4 is keyed by the detail row's person. This differs from the kind 3 lookup
            ' TR_ChequeRecD_4 uses for the same float id.
            Dim AC_AccountTree_ForOtherParts_ID As Long = AC_AccountTree_ForOtherParts_.Get_AC_AccountTree_ID(4, AC_AccountFloat_ID_)
            ' The person's heading is only required for pay-to type 1; type 2 uses the receiver
            ' heading instead.
            If AC_AccountTree_ForOtherParts_ID = -1 And TR_Fix_ChequePayToType_ID_ = 1 Then
                PublicVariables.Err_.ErrDesc = "سر فصل مربوط به حسابهای پرداختنی اشخاص یا شرکتها یافت نشد"
                Exit Function
            End If

            Dim GN_Person_ID_ As Long = -1
            Dim GN_Person_ As New General.GN_Person()
            ' The person row is read for every pay-to type, although type 2 overwrites the
            ' resulting float below.
            Dim dt_person As DataTable = GN_Person_.Select_By_RowID(AC_AccountFloat_ID_)
            If dt_person.Rows.Count > 0 Then
                GN_Person_ID_ = Convert.ToInt64(Validating.GetNumericValue(dt_person.Rows(0)("AC_AccountFloat_ID"), -1))
            End If


            Dim AC_Fix_AutoDoc_ As ERP_Common.Enums.AC_Fix_AutoDoc = Nothing
            Dim DocNo_ As Long = -1
            Dim TR_Fix_RecPayType_ID As Integer = -1
            Dim TR_Fix_RecPayHType_ID As Integer = -1
            If TR_RecPayH_Mode = True Then

                Dim TR_RecPayH_ As New Treasury.TR_RecPayH()
                Dim dt_TR_RecPayH_ As DataTable = TR_RecPayH_.Select_By_RowID(TR_RecPayH_ID_)
                If dt_TR_RecPayH_.Rows.Count > 0 Then
                    DocNo_ = Convert.ToInt64(Validating.GetNumericValue(dt_TR_RecPayH_.Rows(0)("DocNo"), -1))
                    TR_Fix_RecPayType_ID = Convert.ToInt32(Validating.GetNumericValue(dt_TR_RecPayH_.Rows(0)("TR_Fix_RecPayType_ID"), -1))
                    TR_Fix_RecPayHType_ID = Convert.ToInt32(Validating.GetNumericValue(dt_TR_RecPayH_.Rows(0)("TR_Fix_RecPayHType_ID"), -1))
                End If
                Select Case TR_Fix_RecPayType_ID
                    Case 1 '*** رسید دریافت 
                        Dim Note As String = "رسید دریافت شماره " + DocNo_.ToString + " "

                        AC_Fix_AutoDoc_ = Enums.AC_Fix_AutoDoc.TR_RecPayH_1

                    Case 2 '*** رسید پرداخت 
                        Dim Note As String = "اعلامیه پرداخت شماره " + DocNo_.ToString + " "

                        AC_Fix_AutoDoc_ = Enums.AC_Fix_AutoDoc.TR_RecPayH_2

                End Select
            End If
            Dim AC_DocD_ = New AC_DocD(Transaction_, Connection_)
            Dim SortInDocH_ As Long = 0
            Dim SortInDocD_ As Integer = 0
            ' The AC_Fix_AutoDoc_ kind and the source id follow the same RecPayH rules as in
            ' TR_ChequeRecD_4, with TR_ChequeRecD_5 as the kind outside RecPayH mode.
            If TR_RecPayH_Mode = False Then AC_Fix_AutoDoc_ = Enums.AC_Fix_AutoDoc.TR_ChequeRecD_5
            Dim UID_ As String = ""
            Dim Note_ As String = ""
            Note_ = Note_ + "استرداد چک "
            Note_ = Note_ + "شماره " + No_.ToString + " "
            Note_ = Note_ + BankName_ + " "
            Note_ = Note_ + ShobeName_ + " "
            Note_ = Note_ + BankAccountNo_ + " "
            Dim TR_ChequeRecD_ID_for_sarchashm As Long = -1
            If TR_RecPayH_Mode = True Then
                TR_ChequeRecD_ID_for_sarchashm = TR_RecPayH_ID_
            Else
                TR_ChequeRecD_ID_for_sarchashm = TR_ChequeRecD_ID_
            End If

            ' For any pay-to type other than 1 or 2 both headings stay at -1, and the person's
            ' float stays in GN_Person_ID_.
            Dim AC_AccountTree_ID_for_sarchashm As Long = -1
            Dim AC_AccountTree_ForOtherParts_ID_for_sarchashm As Long = -1
            If TR_Fix_ChequePayToType_ID_ = 1 Then
                AC_AccountTree_ID_for_sarchashm = AC_AccountTree_ID
                AC_AccountTree_ForOtherParts_ID_for_sarchashm = AC_AccountTree_ForOtherParts_ID

            ElseIf TR_Fix_ChequePayToType_ID_ = 2 Then
                AC_AccountTree_ID_for_sarchashm = AC_AccountTree_ID
                AC_AccountTree_ForOtherParts_ID_for_sarchashm = AC_AccountTree_ID_Receiver
                ' The receiver's float replaces the person's, so the credit row is tied to the
                ' receiver.
                GN_Person_ID_ = AC_AccountFloat_ID_Receiver
            End If


            Select Case AutoDocMode_
                Case AutoDocMode.INSERT
                    '****** سرفصل حساب بانک 
                    UID_ = Functions.Get_UniqueIdentifier.ToString
                    SortInDocH_ = AC_DocD_.Get_New_SortInDocH(AC_DocH_ID_)
                    SortInDocD_ += 1
                    ' Row 1 debits the coffer heading by Tot_, and row 2 credits the selected
                    ' heading with GN_Person_ID_ as its float. With Tot_ = 750 the voucher gains
                    ' 750 on each side.
                    If AC_DocD_.Insert_(AC_DocH_ID_, AC_AccountTree_ID_for_sarchashm, _
                           -1, -1, -1, ERP_Common.Enums.GN_Fix_Systems.Treasury, _
                          Tot_, 0, SortInDocH_, AC_Fix_AutoDoc_, TR_ChequeRecD_ID_for_sarchashm, _
                          SortInDocD_, Note_, UID_, True) = False Then GoTo Err_Section
                    '****** زیر گروه حساب جاری 
                    UID_ = Functions.Get_UniqueIdentifier.ToString
                    SortInDocH_ = AC_DocD_.Get_New_SortInDocH(AC_DocH_ID_)
                    SortInDocD_ += 1
                    If AC_DocD_.Insert_(AC_DocH_ID_, AC_AccountTree_ForOtherParts_ID_for_sarchashm, _
                            GN_Person_ID_, -1, -1, ERP_Common.Enums.GN_Fix_Systems.Treasury, _
                       0, Tot_, SortInDocH_, AC_Fix_AutoDoc_, TR_ChequeRecD_ID_for_sarchashm, _
                        SortInDocD_, Note_, UID_, True) = False Then GoTo Err_Section

                ' UPDATE writes nothing and still returns True.
                Case AutoDocMode.UPDATE

            End Select

            ' Reached only when the required headings were found and both inserts succeeded.
            TR_ChequeRecD_5 = True
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = CType(Err.Number, String)
            ' Same error capture as TR_ChequeRecD_4, under this method's routine name.
            PublicVariables.Err_.ErrRutine = "ERP_DatabaseLayer.Accounting.AC_AutoDoc.TR_ChequeRecD_5"
        End Try
' Target of a failed insert; the method returns the initial False.
Err_Section:
    End Function
    ''' <summary>
    ''' Writes two rows that mirror the common pair of TR_ChequeRecD_4: the coffer heading (kind 6
    ''' of the header's coffer) is debited and the kind 7 heading of the detail row's bank account
    ''' is credited. There is no RecPayH mode, so rows always carry TR_ChequeRecD_6 and the detail
    ''' row id. Returns False on a missing row, a missing heading or a failed insert.
    ''' </summary>
    Public Function TR_ChequeRecD_6(ByVal TR_ChequeRecD_ID_ As Long, ByVal AC_DocH_ID_ As Long, ByVal AutoDocMode_ As AutoDocMode) As Boolean
        TR_ChequeRecD_6 = False
        Try

            Dim Tot_ As Decimal = 0
            Dim GN_Bank_ID_ As Long = -1
            Dim BankAccount_ID_ As Long = -1
            Dim TR_ChequeRecH_ID_ As Long = -1
            Dim AC_AccountFloat_ID_ As Long = -1
            Dim BankName_ As String = ""
            Dim ShobeName_ As String = ""
            Dim BankAccountNo_ As String = ""
            Dim No_ As String = ""
            Dim TR_ChequeRecH_ID_temp_ As Long = -1
            Dim Coffer_ID_ As Long = -1

            Dim TR_ChequeRecD_ As New Treasury.TR_ChequeRecD()
            Dim dt_TR_ChequeRecD As DataTable = TR_ChequeRecD_.Select_By_RowID(TR_ChequeRecD_ID_)
            If dt_TR_ChequeRecD.Rows.Count > 0 Then
                ' The bank account comes from the detail row and the coffer from the header, the
                ' same sources TR_ChequeRecD_4 uses for these two headings.
                TR_ChequeRecH_ID_temp_ = Convert.ToInt64(Validating.GetNumericValue(dt_TR_ChequeRecD.Rows(0)("TR_ChequeRecH_ID"), -1))
                BankAccount_ID_ = Convert.ToInt64(Validating.GetNumericValue(dt_TR_ChequeRecD.Rows(0)("TR_BankAccount_ID"), -1))
            Else
                PublicVariables.Err_.ErrDesc = "عملیات چک دریافتی یافت نشد"
                Exit Function
            End If
            Dim TR_ChequeRecH_ As New Treasury.TR_ChequeRecH()
            Dim dt_TR_ChequeRecH As DataTable = TR_ChequeRecH_.Select_By_RowID(TR_ChequeRecH_ID_temp_)
            If dt_TR_ChequeRecH.Rows.Count > 0 Then
                AC_AccountFloat_ID_ = Convert.ToInt64(Validating.GetNumericValue(dt_TR_ChequeRecH.Rows(0)("GN_Person_ID"), -1))
                ' A null Tot falls back to -1 and would be posted as the amount.
                Tot_ = Validating.GetNumericValue(dt_TR_ChequeRecH.Rows(0)("Tot"), -1)

                BankName_ = Validating.GetStringValue(dt_TR_ChequeRecH.Rows(0)("BankName"), "")
                ShobeName_ = Validating.GetStringValue(dt_TR_ChequeRecH.Rows(0)("ShobeName"), "")
                BankAccountNo_ = Validating.GetStringValue(dt_TR_ChequeRecH.Rows(0)("BankAccountNo"), "")
                No_ = Validating.GetStringValue(dt_TR_ChequeRecH.Rows(0)("Serial"), "")
                Coffer_ID_ = Convert.ToInt64(Validating.GetNumericValue(dt_TR_ChequeRecH.Rows(0)("TR_Coffer_ID"), -1))
            Else
                PublicVariables.Err_.ErrDesc = "چک دریافتی یافت نشد"
                Exit Function
            End If
            Dim AC_AccountTree_ForOtherParts_ = New AC_AccountTree_ForOtherParts()
            Dim AC_AccountTree_ID As Long = -1

            ' Both headings are required here, since each of the two rows uses one of them.
            AC_AccountTree_ID = AC_AccountTree_ForOtherParts_.Get_AC_AccountTree_ID(7, BankAccount_ID_)
            If AC_AccountTree_ID = -1 Then
                PublicVariables.Err_.ErrDesc = "سر فصل مربوط به اسناد دریافتنی در جریان وصول حساب بانکی یافت نشد"
                Exit Function
            End If
            Dim AC_AccountTree_ID_of_coffer As Long = AC_AccountTree_ForOtherParts_.Get_AC_AccountTree_ID(6, Coffer_ID_)
            If AC_AccountTree_ID_of_coffer = -1 Then
                PublicVariables.Err_.ErrDesc = "سر فصل مربوط به حسابهای اسناد دریافتنی نزد صندوق یافت نشد"
                Exit Function
            End If
            Dim AC_DocD_ = New AC_DocD(Transaction_, Connection_)
            Dim SortInDocH_ As Long = 0
            Dim SortInDocD_ As Integer = 0
            ' The kind is fixed because this method has no TR_RecPayH path.
            Dim AC_Fix_AutoDoc_ As ERP_Common.Enums.AC_Fix_AutoDoc = Enums.AC_Fix_AutoDoc.TR_ChequeRecD_6
            Dim UID_ As String = ""
            ' The note is built the same way as in the other two methods, with a different leading
            ' phrase.
            Dim Note_ As String = ""
            Note_ = Note_ + "برگشت در حساب بانکی چک "
            Note_ = Note_ + "شماره " + No_.ToString + " "
            Note_ = Note_ + BankName_ + " "
            Note_ = Note_ + ShobeName_ + " "
            Note_ = Note_ + BankAccountNo_ + " "

            Select Case AutoDocMode_
                Case AutoDocMode.INSERT
                    '****** برگشت در حساب بانک نزد صندوق - یک نوع دریافت نقدی از صندوق 
                    UID_ = Functions.Get_UniqueIdentifier.ToString
                    SortInDocH_ = AC_DocD_.Get_New_SortInDocH(AC_DocH_ID_)
                    SortInDocD_ += 1
                    ' With Tot_ = 300, row 1 debits the coffer heading by 300 and row 2 credits
                    ' the kind 7 heading by 300, undoing the pair TR_ChequeRecD_4 posts for the
                    ' same amounts.
                    If AC_DocD_.Insert_(AC_DocH_ID_, AC_AccountTree_ID_of_coffer, _
                         -1, -1, -1, ERP_Common.Enums.GN_Fix_Systems.Treasury, _
                       Tot_, 0, SortInDocH_, AC_Fix_AutoDoc_, TR_ChequeRecD_ID_, _
                         SortInDocD_, Note_, UID_, True) = False Then GoTo Err_Section

                    '****** برگشت در حساب بانک نزد صندوق - یک نوع دریافت نقدی از صندوق 
                    UID_ = Functions.Get_UniqueIdentifier.ToString
                    SortInDocH_ = AC_DocD_.Get_New_SortInDocH(AC_DocH_ID_)
                    SortInDocD_ += 1
                    If AC_DocD_.Insert_(AC_DocH_ID_, AC_AccountTree_ID, _
                         -1, -1, -1, ERP_Common.Enums.GN_Fix_Systems.Treasury, _
                        0, Tot_, SortInDocH_, AC_Fix_AutoDoc_, TR_ChequeRecD_ID_, _
                         SortInDocD_, Note_, UID_, True) = False Then GoTo Err_Section

                ' UPDATE writes nothing and still returns True.
                Case AutoDocMode.UPDATE

            End Select

            ' Reached only when both headings were found and both inserts succeeded.
            TR_ChequeRecD_6 = True
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = CType(Err.Number, String)
            PublicVariables.Err_.ErrRutine = "ERP_DatabaseLayer.Accounting.AC_AutoDoc.TR_ChequeRecD_6"
        End Try
' Target of a failed insert; the method returns the initial False.
Err_Section:
    End Function
End Class
End Namespace
