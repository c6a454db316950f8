' Builds a balancing pair of accounting document lines for one paid cheque detail, in two variants
' on the partial class AC_AutoDoc: TR_ChequePayD_2 and TR_ChequePayD_3. Each variant follows a
' chain of single-row lookups from the cheque detail to its header, cheque book page, cheque book
' and bank account, and returns False at the first missing row. It then resolves account-tree IDs
' for the bank account, the person and the two guaranty types, and picks one account for each side
' from the cheque type and pay-to type. Finally it inserts two mirrored AC_DocD rows under the
' given document header. The variants differ in which account goes on each side, which row carries
' the float account, the default auto-doc kind and the description prefix, and both report errors
' through PublicVariables.Err_ instead of throwing.
Imports System.Data.SqlClient
Imports WelmeviaLibrary.WelmeviaValidation
Imports ERP_Common
Imports ERP_Common.Enums
Imports ERP_DatabaseLayer.General
Imports ERP_DatabaseLayer.Treasury

Namespace Accounting
    Partial Public Class AC_AutoDoc

#Region "Field"

#End Region

        ''' <summary>
        ''' Returns True only when execution reaches the end of the Try block; every early exit
        ''' jumps to Exit_Function while Result_ is still False. TR_RecPayH_Mode decides whether the
        ''' lines are tagged from the receive/pay header TR_RecPayH_ID_ or from the cheque detail
        ''' itself. AC_DocH_ID_ must name the header the lines belong to, because each new sort
        ''' position is read from it.
        ''' </summary>
        Public Function TR_ChequePayD_2(ByVal TR_ChequePayD_ID_ As Long, ByVal AC_DocH_ID_ As Long, ByVal AutoDocMode_ As AC_AutoDoc.AutoDocMode, ByVal TR_RecPayH_Mode As Boolean, ByVal TR_RecPayH_ID_ As Long) As Boolean
            Dim Result_ As Boolean = False
            Try

                ' A value of -1 marks an ID that was not found. TR_Fix_ChequePayToType_ID starts
                ' at 1, but the detail row always overwrites it, and a null there becomes -1.
                Dim TR_ChequePayH_ID As Long = -1
                Dim GN_Person_ID As Long = -1
                Dim Tot = CDec(0)
                Dim TR_Fix_ChequeType_ID = -1
                Dim TR_GuarantyType_ID As Long = -1
                Dim TR_GuarantyTypeObverse_ID As Long = -1
                Dim TR_Fix_ChequePayToType_ID = 1
                Dim AC_AccountTree_ID_Receiver As Long = -1
                Dim AC_AccountFloat_ID_Receiver As Long = -1

                Dim TR_ChequePayD_Temp_ As New TR_ChequePayD
                ' Only the first row of the returned DataTable is read, and an empty table is
                ' treated as a missing record.
                Dim TR_ChequePayD_DataTable_ As DataTable = TR_ChequePayD_Temp_.Select_By_RowID(TR_ChequePayD_ID_)

                If TR_ChequePayD_DataTable_.Rows.Count > 0 Then
                    ' The second argument to Validating.GetNumericValue is the fallback value, so
                    ' each absent field comes back as -1 before the CLng or CInt conversion.
                    TR_ChequePayH_ID = CLng(Validating.GetNumericValue(TR_ChequePayD_DataTable_.Rows(0)("TR_ChequePayH_ID"), -1))
                    GN_Person_ID = CLng(Validating.GetNumericValue(TR_ChequePayD_DataTable_.Rows(0)("GN_Person_ID"), -1))
                    Tot = Validating.GetNumericValue(TR_ChequePayD_DataTable_.Rows(0)("Tot"), -1)
                    TR_Fix_ChequeType_ID = CInt(Validating.GetNumericValue(TR_ChequePayD_DataTable_.Rows(0)("TR_Fix_ChequeType_ID"), -1))
                    TR_GuarantyType_ID = CLng(Validating.GetNumericValue(TR_ChequePayD_DataTable_.Rows(0)("TR_GuarantyType_ID"), -1))
                    TR_GuarantyTypeObverse_ID = CLng(Validating.GetNumericValue(TR_ChequePayD_DataTable_.Rows(0)("TR_GuarantyTypeObverse_ID"), -1))
                    TR_Fix_ChequePayToType_ID = CInt(Validating.GetNumericValue(TR_ChequePayD_DataTable_.Rows(0)("TR_Fix_ChequePayToType_ID"), -1))
                    AC_AccountTree_ID_Receiver = CLng(Validating.GetNumericValue(TR_ChequePayD_DataTable_.Rows(0)("AC_AccountTree_ID_Receiver"), -1))
                    AC_AccountFloat_ID_Receiver = CLng(Validating.GetNumericValue(TR_ChequePayD_DataTable_.Rows(0)("AC_AccountFloat_ID_Receiver"), -1))

                Else
                    ' A missing detail row ends the method with False and leaves Err_ unchanged.
                    GoTo Exit_Function
                End If

                Dim TR_ChequeBookPage_ID As Long = -1
                Dim TR_ChequePayH_Temp_ As New TR_ChequePayH
                Dim TR_ChequePayH_DataTable_ As DataTable = TR_ChequePayH_Temp_.Select_By_RowID(TR_ChequePayH_ID)

                ' Each lookup in the chain uses the ID read by the one before it, so the order
                ' header, page, book, bank account cannot be changed. Any missing row returns
                ' False without setting an error message.
                If TR_ChequePayH_DataTable_.Rows.Count > 0 Then
                    TR_ChequeBookPage_ID = CLng(Validating.GetNumericValue(TR_ChequePayH_DataTable_.Rows(0)("TR_ChequeBookPage_ID"), -1))
                Else
                    GoTo Exit_Function
                End If
                ' Drops the table reference once its one value has been read; the same pattern
                ' follows each later lookup.
                TR_ChequePayH_DataTable_ = Nothing

                Dim TR_ChequeBookPage_Serial As String = ""
                Dim TR_ChequeBook_ID As Long = -1
                Dim TR_ChequeBookPage_Temp_ As New TR_ChequeBookPage
                Dim TR_ChequeBookPage_DataTable_ As DataTable = TR_ChequeBookPage_Temp_.Select_By_RowID(TR_ChequeBookPage_ID)
                If TR_ChequeBookPage_DataTable_.Rows.Count > 0 Then
                    ' The serial and the bank account RowName are used only to build the line
                    ' description.
                    TR_ChequeBookPage_Serial = Validating.GetStringValue(TR_ChequeBookPage_DataTable_.Rows(0)("Serial"), "")
                    TR_ChequeBook_ID = CLng(Validating.GetNumericValue(TR_ChequeBookPage_DataTable_.Rows(0)("TR_ChequeBook_ID"), -1))
                Else
                    GoTo Exit_Function
                End If
                TR_ChequeBookPage_DataTable_ = Nothing

                Dim TR_BankAccount_ID As Long = -1
                Dim TR_ChequeBook_Temp_ As New TR_ChequeBook
                Dim TR_ChequeBook_DataTable_ As DataTable = TR_ChequeBook_Temp_.Select_By_RowID(TR_ChequeBook_ID)
                If TR_ChequeBook_DataTable_.Rows.Count > 0 Then
                    TR_BankAccount_ID = CLng(Validating.GetNumericValue(TR_ChequeBook_DataTable_.Rows(0)("TR_BankAccount_ID"), -1))
                Else
                    GoTo Exit_Function
                End If
                TR_ChequeBook_DataTable_ = Nothing

                Dim TR_BankAccount_RowName As String = ""
                Dim TR_BankAccount_Temp_ As New TR_BankAccount
                Dim TR_BankAccount_DataTable_ As DataTable = TR_BankAccount_Temp_.Select_By_RowID(TR_BankAccount_ID)
                If TR_BankAccount_DataTable_.Rows.Count > 0 Then
                    TR_BankAccount_RowName = Validating.GetStringValue(TR_BankAccount_DataTable_.Rows(0)("RowName"), "")
                Else
                    GoTo Exit_Function
                End If
                TR_BankAccount_DataTable_ = Nothing

                Dim AC_AccountTree_ForOtherParts_ As New AC_AccountTree_ForOtherParts
                ' The first argument of Get_AC_AccountTree_ID selects what kind of entity the
                ' second ID refers to. Here 2 goes with the bank account, and below 4 goes with
                ' the person, 8 with the guaranty type and 9 with the guaranty obverse type.
                Dim AC_AccountTree_ID_BankAccount As Long = AC_AccountTree_ForOtherParts_.Get_AC_AccountTree_ID(2, TR_BankAccount_ID)

                ' Each check fails only for the cheque type that will use that account. The bank
                ' and person accounts are required for type 1, with the person account required
                ' only when pay-to type is 1, and the guaranty accounts are required for type 2.
                ' So a type 2 cheque whose bank account has no tree entry still goes ahead.
                If AC_AccountTree_ID_BankAccount = -1 And TR_Fix_ChequeType_ID = 1 Then
                    PublicVariables.Err_.ErrDesc = "سر فصل مربوط به اسناد پرداختنی حساب بانکی یافت نشد"
                    GoTo Exit_Function
                End If

                Dim AC_AccountTree_ID_Person As Long = AC_AccountTree_ForOtherParts_.Get_AC_AccountTree_ID(4, GN_Person_ID)
                If AC_AccountTree_ID_Person = -1 And TR_Fix_ChequeType_ID = 1 And TR_Fix_ChequePayToType_ID = 1 Then
                    PublicVariables.Err_.ErrDesc = "سر فصل مربوط به حسابهای پرداختنی اشخاص یا شرکتها یافت نشد"
                    GoTo Exit_Function
                End If

                Dim AC_AccountTree_ID_Guarantee As Long = AC_AccountTree_ForOtherParts_.Get_AC_AccountTree_ID(8, TR_GuarantyType_ID)
                If AC_AccountTree_ID_Guarantee = -1 And TR_Fix_ChequeType_ID = 2 Then
                    PublicVariables.Err_.ErrDesc = "سر فصل مربوط به اسناد انتظامی نوع تضمین یافت نشد"
                    GoTo Exit_Function
                End If

                Dim AC_AccountTree_ID_Guarantee_Obverse As Long = AC_AccountTree_ForOtherParts_.Get_AC_AccountTree_ID(9, TR_GuarantyTypeObverse_ID)
                If AC_AccountTree_ID_Guarantee_Obverse = -1 And TR_Fix_ChequeType_ID = 2 Then
                    PublicVariables.Err_.ErrDesc = "سر فصل مربوط به طرف حساب انتظامی نوع طرف تضمین یافت نشد"
                    GoTo Exit_Function
                End If

                Dim GN_Person_AccountFloat_ID As Long = -1
                Dim GN_Person_Temp_ As New GN_Person
                ' The person row is optional: if it is missing, the float ID stays -1 and nothing
                ' fails. For pay-to type 2 this value is replaced later by the receiver's float
                ' account.
                Dim GN_Person_DataTable_ As DataTable = GN_Person_Temp_.Select_By_RowID(GN_Person_ID)

                If GN_Person_DataTable_.Rows.Count > 0 Then
                    GN_Person_AccountFloat_ID = CLng(Validating.GetNumericValue(GN_Person_DataTable_.Rows(0)("AC_AccountFloat_ID"), -1))
                End If

                Dim Fix_AutoDoc As Enums.AC_Fix_AutoDoc = 0
                Dim TR_RecPayH_DocNo As Long = -1
                Dim TR_RecPayH_TR_Fix_RecPayType_ID As Integer = -1
                ' In RecPayH mode the auto-doc kind comes from the receive/pay header's type, with
                ' types 1 and 2 mapped to their matching AC_Fix_AutoDoc members.
                If TR_RecPayH_Mode = True Then
                    Dim TR_RecPayH_Temp_ As New TR_RecPayH
                    Dim TR_RecPayH_DataTable As DataTable = TR_RecPayH_Temp_.Select_By_RowID(TR_RecPayH_ID_)
                    If TR_RecPayH_DataTable.Rows.Count > 0 Then
                        TR_RecPayH_DocNo = CLng(Validating.GetNumericValue(TR_RecPayH_DataTable.Rows(0)("DocNo"), -1))
                        TR_RecPayH_TR_Fix_RecPayType_ID = CInt(Validating.GetNumericValue(TR_RecPayH_DataTable.Rows(0)("TR_Fix_RecPayType_ID"), -1))
                        Dim TR_RecPayH_TR_Fix_RecPayHType_ID As Integer = CInt(Validating.GetNumericValue(TR_RecPayH_DataTable.Rows(0)("TR_Fix_RecPayHType_ID"), -1))
                    End If


                    Select Case TR_RecPayH_TR_Fix_RecPayType_ID
                        Case 1 'رسید دریافت
                            Dim str = "رسید دریافت شماره " & TR_RecPayH_DocNo.ToString & " "
                            Fix_AutoDoc = Enums.AC_Fix_AutoDoc.رسید_دریافت
                        Case 2 'اعلامیه پرداخت
                            Dim str = "اعلامیه پرداخت شماره " & TR_RecPayH_DocNo.ToString & " "
                            Fix_AutoDoc = Enums.AC_Fix_AutoDoc.اعلامیه_پرداخت
                        Case 3 'آگهی واریز بابت دریافت
                        Case 4 'آگهی برداشت بابت پرداخت
                    End Select
                End If
                ' The detail writer is built on the class's Transaction_ and Connection_, so both
                ' lines are written through the same connection and transaction.
                Dim AC_DocD_As As AC_DocD = New AC_DocD(Transaction_, Connection_)
                Dim DocD_SortInDocH As Long = 0
                Dim RowNumber = 0

                ' Outside RecPayH mode this method always uses its own fixed AC_Fix_AutoDoc
                ' member.
                If TR_RecPayH_Mode = False Then
                    Fix_AutoDoc = Enums.AC_Fix_AutoDoc.استرداد_چک
                End If

                Dim AC_DocD_RowGUID As String = ""

                ' The description is a fixed prefix, then an extra word when the cheque type is 2,
                ' then the number label, the page serial and the bank account name, each followed
                ' by a space. For example, serial 1234 on an account named Main ends in "1234 Main
                ' ".
                Dim AC_DocD_Desc As String = ""
                AC_DocD_Desc &= "استرداد چک "
                If TR_Fix_ChequeType_ID = 2 Then AC_DocD_Desc &= "تضمینی "
                AC_DocD_Desc &= "شماره " & TR_ChequeBookPage_Serial.ToString & " " & TR_BankAccount_RowName & " "

                ' The FK ID links the generated lines back to their source: the receive/pay header
                ' in RecPayH mode, otherwise the cheque detail.
                Dim AC_DocD_FK_ID As Long = -1
                If TR_RecPayH_Mode = True Then
                    AC_DocD_FK_ID = TR_RecPayH_ID_
                Else
                    AC_DocD_FK_ID = TR_ChequePayD_ID_
                End If


                Dim AC_AccountTree_ID_Obverse As Long = -1
                Dim AC_AccountTree_ID_Reverse As Long = -1

                ' Type 1 puts the bank account on the first line and puts the person (pay-to 1) or
                ' the receiver account (pay-to 2) on the second. Type 2 puts the guaranty account
                ' first and the guaranty obverse or receiver second. Any pay-to value other than 1
                ' or 2 leaves the second account at -1, and any other cheque type leaves both
                ' accounts at -1.
                Select Case TR_Fix_ChequeType_ID
                    Case 1 'چکهای شخصی
                        AC_AccountTree_ID_Obverse = AC_AccountTree_ID_BankAccount

                        If TR_Fix_ChequePayToType_ID = 1 Then 'شخص یا شرکت
                            AC_AccountTree_ID_Reverse = AC_AccountTree_ID_Person
                        ElseIf TR_Fix_ChequePayToType_ID = 2 Then 'متفرقه
                            AC_AccountTree_ID_Reverse = AC_AccountTree_ID_Receiver
                            ' The receiver tree and float IDs come from the cheque detail row
                            ' itself, so pay-to type 2 does not depend on the person record.
                            GN_Person_AccountFloat_ID = AC_AccountFloat_ID_Receiver
                        End If

                    Case 2 'چکهای تضمینی

                        AC_AccountTree_ID_Obverse = AC_AccountTree_ID_Guarantee

                        If TR_Fix_ChequePayToType_ID = 1 Then
                            AC_AccountTree_ID_Reverse = AC_AccountTree_ID_Guarantee_Obverse
                        ElseIf TR_Fix_ChequePayToType_ID = 2 Then
                            AC_AccountTree_ID_Reverse = AC_AccountTree_ID_Receiver
                            GN_Person_AccountFloat_ID = AC_AccountFloat_ID_Receiver
                        End If

                End Select

                ' INSERT writes two lines, each with a fresh GUID, the next sort position under
                ' the header and row numbers 1 and 2. The first line puts Tot in the first amount
                ' argument and 0 in the second, and the second line swaps them, so the pair
                ' offsets. For example, Tot = 500 gives (500, 0) and (0, 500). The float account
                ' goes only on the second line.
                Select Case AutoDocMode_
                    Case AC_AutoDoc.AutoDocMode.INSERT
                        AC_DocD_RowGUID = Functions.Get_UniqueIdentifier.ToString
                        ' The sort position is read again before each insert, so the second line
                        ' is placed after the first.
                        DocD_SortInDocH = AC_DocD_As.Get_New_SortInDocH(AC_DocH_ID_)
                        RowNumber += 1

                        ' A failed insert returns False at once. The first line may already be
                        ' written, and this method does not remove it.
                        If Not AC_DocD_As.Insert_(AC_DocH_ID_, AC_AccountTree_ID_Obverse, -1, -1, -1, Enums.GN_Fix_Systems.Treasury, Tot, 0, DocD_SortInDocH, Fix_AutoDoc, AC_DocD_FK_ID, RowNumber, AC_DocD_Desc, AC_DocD_RowGUID, True) Then GoTo Exit_Function

                        AC_DocD_RowGUID = Functions.Get_UniqueIdentifier.ToString
                        DocD_SortInDocH = AC_DocD_As.Get_New_SortInDocH(AC_DocH_ID_)
                        RowNumber += 1

                        If Not AC_DocD_As.Insert_(AC_DocH_ID_, AC_AccountTree_ID_Reverse, GN_Person_AccountFloat_ID, -1, -1, Enums.GN_Fix_Systems.Treasury, 0, Tot, DocD_SortInDocH, Fix_AutoDoc, AC_DocD_FK_ID, RowNumber, AC_DocD_Desc, AC_DocD_RowGUID, True) Then GoTo Exit_Function
                    Case AC_AutoDoc.AutoDocMode.UPDATE
                End Select
                ' Result_ is set here only after every earlier step has passed.
                Result_ = True

            Catch ex As Exception
                ' Exceptions are not rethrown. The Err object's description and number, together
                ' with this routine's name, are copied into the shared PublicVariables.Err_, and
                ' the method returns False.
                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = Err.Number
                PublicVariables.Err_.ErrRutine = "ERP_DatabaseLayer.Accounting.AC_AutoDoc.TR_ChequePayD_2"
            End Try
Exit_Function:
            Return Result_
        End Function
        ''' <summary>
        ''' Takes the same parameters, uses the same lookup chain and checks, and follows the same
        ''' return rules as TR_ChequePayD_2, but the pair runs the other way. The payee or
        ''' guaranty-obverse side comes first and the bank or guaranty account second, and the
        ''' method uses its own default auto-doc kind and description prefix.
        ''' </summary>
        Public Function TR_ChequePayD_3(ByVal TR_ChequePayD_ID_ As Long, ByVal AC_DocH_ID_ As Long, ByVal AutoDocMode_ As AC_AutoDoc.AutoDocMode, ByVal TR_RecPayH_Mode As Boolean, ByVal TR_RecPayH_ID_ As Long) As Boolean
            Dim Result_ As Boolean = False
            Try

                Dim TR_ChequePayH_ID As Long = -1
                Dim GN_Person_ID As Long = -1
                Dim Tot = CDec(0)
                Dim TR_Fix_ChequeType_ID = -1
                Dim TR_GuarantyType_ID As Long = -1
                Dim TR_GuarantyTypeObverse_ID As Long = -1
                Dim TR_Fix_ChequePayToType_ID = 1
                Dim AC_AccountTree_ID_Receiver As Long = -1
                Dim AC_AccountFloat_ID_Receiver As Long = -1

                Dim TR_ChequePayD_Temp_ As New TR_ChequePayD
                ' A missing detail row again returns False with no error message, as does each
                ' later link in the chain.
                Dim TR_ChequePayD_DataTable_ As DataTable = TR_ChequePayD_Temp_.Select_By_RowID(TR_ChequePayD_ID_)

                If TR_ChequePayD_DataTable_.Rows.Count > 0 Then
                    TR_ChequePayH_ID = CLng(Validating.GetNumericValue(TR_ChequePayD_DataTable_.Rows(0)("TR_ChequePayH_ID"), -1))
                    GN_Person_ID = CLng(Validating.GetNumericValue(TR_ChequePayD_DataTable_.Rows(0)("GN_Person_ID"), -1))
                    Tot = Validating.GetNumericValue(TR_ChequePayD_DataTable_.Rows(0)("Tot"), -1)
                    TR_Fix_ChequeType_ID = CInt(Validating.GetNumericValue(TR_ChequePayD_DataTable_.Rows(0)("TR_Fix_ChequeType_ID"), -1))
                    TR_GuarantyType_ID = CLng(Validating.GetNumericValue(TR_ChequePayD_DataTable_.Rows(0)("TR_GuarantyType_ID"), -1))
                    TR_GuarantyTypeObverse_ID = CLng(Validating.GetNumericValue(TR_ChequePayD_DataTable_.Rows(0)("TR_GuarantyTypeObverse_ID"), -1))
                    TR_Fix_ChequePayToType_ID = CInt(Validating.GetNumericValue(TR_ChequePayD_DataTable_.Rows(0)("TR_Fix_ChequePayToType_ID"), -1))
                    AC_AccountTree_ID_Receiver = CLng(Validating.GetNumericValue(TR_ChequePayD_DataTable_.Rows(0)("AC_AccountTree_ID_Receiver"), -1))
                    AC_AccountFloat_ID_Receiver = CLng(Validating.GetNumericValue(TR_ChequePayD_DataTable_.Rows(0)("AC_AccountFloat_ID_Receiver"), -1))

                Else
                    GoTo Exit_Function
                End If

                Dim TR_ChequeBookPage_ID As Long = -1
                Dim TR_ChequePayH_Temp_ As New TR_ChequePayH
                Dim TR_ChequePayH_DataTable_ As DataTable = TR_ChequePayH_Temp_.Select_By_RowID(TR_ChequePayH_ID)

                If TR_ChequePayH_DataTable_.Rows.Count > 0 Then
                    TR_ChequeBookPage_ID = CLng(Validating.GetNumericValue(TR_ChequePayH_DataTable_.Rows(0)("TR_ChequeBookPage_ID"), -1))
                Else
                    GoTo Exit_Function
                End If
                TR_ChequePayH_DataTable_ = Nothing

                Dim TR_ChequeBookPage_Serial As String = ""
                Dim TR_ChequeBook_ID As Long = -1
                Dim TR_ChequeBookPage_Temp_ As New TR_ChequeBookPage
                Dim TR_ChequeBookPage_DataTable_ As DataTable = TR_ChequeBookPage_Temp_.Select_By_RowID(TR_ChequeBookPage_ID)
                If TR_ChequeBookPage_DataTable_.Rows.Count > 0 Then
                    TR_ChequeBookPage_Serial = Validating.GetStringValue(TR_ChequeBookPage_DataTable_.Rows(0)("Serial"), "")
                    TR_ChequeBook_ID = CLng(Validating.GetNumericValue(TR_ChequeBookPage_DataTable_.Rows(0)("TR_ChequeBook_ID"), -1))
                Else
                    GoTo Exit_Function
                End If
                TR_ChequeBookPage_DataTable_ = Nothing

                Dim TR_BankAccount_ID As Long = -1
                Dim TR_ChequeBook_Temp_ As New TR_ChequeBook
                Dim TR_ChequeBook_DataTable_ As DataTable = TR_ChequeBook_Temp_.Select_By_RowID(TR_ChequeBook_ID)
                If TR_ChequeBook_DataTable_.Rows.Count > 0 Then
                    TR_BankAccount_ID = CLng(Validating.GetNumericValue(TR_ChequeBook_DataTable_.Rows(0)("TR_BankAccount_ID"), -1))
                Else
                    GoTo Exit_Function
                End If
                TR_ChequeBook_DataTable_ = Nothing

                Dim TR_BankAccount_RowName As String = ""
                Dim TR_BankAccount_Temp_ As New TR_BankAccount
                Dim TR_BankAccount_DataTable_ As DataTable = TR_BankAccount_Temp_.Select_By_RowID(TR_BankAccount_ID)
                If TR_BankAccount_DataTable_.Rows.Count > 0 Then
                    TR_BankAccount_RowName = Validating.GetStringValue(TR_BankAccount_DataTable_.Rows(0)("RowName"), "")
                Else
                    GoTo Exit_Function
                End If
                TR_BankAccount_DataTable_ = Nothing

                Dim AC_AccountTree_ForOtherParts_ As New AC_AccountTree_ForOtherParts
                ' The bank account tree ID is used as the second line's account for type 1, so it
                ' is required only for that type.
                Dim AC_AccountTree_ID_BankAccount As Long = AC_AccountTree_ForOtherParts_.Get_AC_AccountTree_ID(2, TR_BankAccount_ID)

                If AC_AccountTree_ID_BankAccount = -1 And TR_Fix_ChequeType_ID = 1 Then
                    PublicVariables.Err_.ErrDesc = "سر فصل مربوط به اسناد پرداختنی حساب بانکی یافت نشد"
                    GoTo Exit_Function
                End If

                ' For type 1 with pay-to 1 the person account becomes the first line's account, so
                ' its absence stops the method here.
                Dim AC_AccountTree_ID_Person As Long = AC_AccountTree_ForOtherParts_.Get_AC_AccountTree_ID(4, GN_Person_ID)
                If AC_AccountTree_ID_Person = -1 And TR_Fix_ChequeType_ID = 1 And TR_Fix_ChequePayToType_ID = 1 Then
                    PublicVariables.Err_.ErrDesc = "سر فصل مربوط به حسابهای پرداختنی اشخاص یا شرکتها یافت نشد"
                    GoTo Exit_Function
                End If

                Dim AC_AccountTree_ID_Guarantee As Long = AC_AccountTree_ForOtherParts_.Get_AC_AccountTree_ID(8, TR_GuarantyType_ID)
                If AC_AccountTree_ID_Guarantee = -1 And TR_Fix_ChequeType_ID = 2 Then
                    PublicVariables.Err_.ErrDesc = "سر فصل مربوط به اسناد انتظامی نوع تضمین یافت نشد"
                    GoTo Exit_Function
                End If

                Dim AC_AccountTree_ID_Guarantee_Obverse As Long = AC_AccountTree_ForOtherParts_.Get_AC_AccountTree_ID(9, TR_GuarantyTypeObverse_ID)
                If AC_AccountTree_ID_Guarantee_Obverse = -1 And TR_Fix_ChequeType_ID = 2 Then
                    PublicVariables.Err_.ErrDesc = "سر فصل مربوط به طرف حساب انتظامی نوع طرف تضمین یافت نشد"
                    GoTo Exit_Function
                End If

                Dim GN_Person_AccountFloat_ID As Long = -1
                Dim GN_Person_Temp_ As New GN_Person
                ' As in the other variant, a missing person row is tolerated and leaves the float
                ' ID at -1.
                Dim GN_Person_DataTable_ As DataTable = GN_Person_Temp_.Select_By_RowID(GN_Person_ID)

                If GN_Person_DataTable_.Rows.Count > 0 Then
                    GN_Person_AccountFloat_ID = CLng(Validating.GetNumericValue(GN_Person_DataTable_.Rows(0)("AC_AccountFloat_ID"), -1))
                End If

                Dim Fix_AutoDoc As Enums.AC_Fix_AutoDoc = 0
                Dim TR_RecPayH_DocNo As Long = -1
                Dim TR_RecPayH_TR_Fix_RecPayType_ID As Integer = -1
                ' The header type maps to the auto-doc kind exactly as in TR_ChequePayD_2.
                If TR_RecPayH_Mode = True Then
                    Dim TR_RecPayH_Temp_ As New TR_RecPayH
                    Dim TR_RecPayH_DataTable As DataTable = TR_RecPayH_Temp_.Select_By_RowID(TR_RecPayH_ID_)
                    If TR_RecPayH_DataTable.Rows.Count > 0 Then
                        TR_RecPayH_DocNo = CLng(Validating.GetNumericValue(TR_RecPayH_DataTable.Rows(0)("DocNo"), -1))
                        TR_RecPayH_TR_Fix_RecPayType_ID = CInt(Validating.GetNumericValue(TR_RecPayH_DataTable.Rows(0)("TR_Fix_RecPayType_ID"), -1))
                        Dim TR_RecPayH_TR_Fix_RecPayHType_ID As Integer = CInt(Validating.GetNumericValue(TR_RecPayH_DataTable.Rows(0)("TR_Fix_RecPayHType_ID"), -1))
                    End If


                    Select Case TR_RecPayH_TR_Fix_RecPayType_ID
                        Case 1 'رسید دریافت
                            Dim str = "رسید دریافت شماره " & TR_RecPayH_DocNo.ToString & " "
                            Fix_AutoDoc = Enums.AC_Fix_AutoDoc.رسید_دریافت
                        Case 2 'اعلامیه پرداخت
                            Dim str = "اعلامیه پرداخت شماره " & TR_RecPayH_DocNo.ToString & " "
                            Fix_AutoDoc = Enums.AC_Fix_AutoDoc.اعلامیه_پرداخت
                        Case 3 'آگهی واریز بابت دریافت
                        Case 4 'آگهی برداشت بابت پرداخت
                    End Select
                End If
                Dim AC_DocD_As As AC_DocD = New AC_DocD(Transaction_, Connection_)
                Dim DocD_SortInDocH As Long = 0
                Dim RowNumber = 0

                ' Outside RecPayH mode this method's kind is a different AC_Fix_AutoDoc member
                ' from the one TR_ChequePayD_2 uses, so the two sets of lines can be told apart.
                If TR_RecPayH_Mode = False Then
                    Fix_AutoDoc = Enums.AC_Fix_AutoDoc.واگذاری_چک
                End If

                Dim AC_DocD_RowGUID As String = ""

                Dim AC_DocD_Desc As String = ""
                ' The description has the same layout as the other variant; only the leading
                ' phrase differs.
                AC_DocD_Desc &= "واگذاری چک "
                If TR_Fix_ChequeType_ID = 2 Then AC_DocD_Desc &= "تضمینی "
                AC_DocD_Desc &= "شماره " & TR_ChequeBookPage_Serial.ToString & " " & TR_BankAccount_RowName & " "

                Dim AC_DocD_FK_ID As Long = -1
                If TR_RecPayH_Mode = True Then
                    AC_DocD_FK_ID = TR_RecPayH_ID_
                Else
                    AC_DocD_FK_ID = TR_ChequePayD_ID_
                End If


                Dim AC_AccountTree_ID_Obverse As Long = -1
                Dim AC_AccountTree_ID_Reverse As Long = -1

                ' This mirrors TR_ChequePayD_2. Type 1 puts the person (pay-to 1) or the receiver
                ' (pay-to 2) on the first line and the bank account on the second. Type 2 puts the
                ' guaranty obverse or the receiver first and the guaranty account second. A pay-to
                ' value other than 1 or 2 leaves the first account at -1, while the second account
                ' is always set for types 1 and 2.
                Select Case TR_Fix_ChequeType_ID
                    Case 1 'چکهای شخصی
                        If TR_Fix_ChequePayToType_ID = 1 Then 'شخص یا شرکت
                            AC_AccountTree_ID_Obverse = AC_AccountTree_ID_Person
                        ElseIf TR_Fix_ChequePayToType_ID = 2 Then 'متفرقه
                            AC_AccountTree_ID_Obverse = AC_AccountTree_ID_Receiver
                            GN_Person_AccountFloat_ID = AC_AccountFloat_ID_Receiver
                        End If
                        AC_AccountTree_ID_Reverse = AC_AccountTree_ID_BankAccount
                    Case 2 'چکهای تضمینی

                        If TR_Fix_ChequePayToType_ID = 1 Then
                            AC_AccountTree_ID_Obverse = AC_AccountTree_ID_Guarantee_Obverse
                        ElseIf TR_Fix_ChequePayToType_ID = 2 Then
                            AC_AccountTree_ID_Obverse = AC_AccountTree_ID_Receiver
                            GN_Person_AccountFloat_ID = AC_AccountFloat_ID_Receiver
                        End If
                        AC_AccountTree_ID_Reverse = AC_AccountTree_ID_Guarantee

                End Select

                ' The amounts follow the same pattern, (Tot, 0) then (0, Tot). The float account
                ' now goes on the first line, next to the payee account, and the second line gets
                ' -1.
                Select Case AutoDocMode_
                    Case AC_AutoDoc.AutoDocMode.INSERT
                        AC_DocD_RowGUID = Functions.Get_UniqueIdentifier.ToString
                        DocD_SortInDocH = AC_DocD_As.Get_New_SortInDocH(AC_DocH_ID_)
                        RowNumber += 1

                        ' If either insert fails, the method stops with False and keeps any line
                        ' already written.
                        If Not AC_DocD_As.Insert_(AC_DocH_ID_, AC_AccountTree_ID_Obverse, GN_Person_AccountFloat_ID, -1, -1, Enums.GN_Fix_Systems.Treasury, Tot, 0, DocD_SortInDocH, Fix_AutoDoc, AC_DocD_FK_ID, RowNumber, AC_DocD_Desc, AC_DocD_RowGUID, True) Then GoTo Exit_Function

                        AC_DocD_RowGUID = Functions.Get_UniqueIdentifier.ToString
                        DocD_SortInDocH = AC_DocD_As.Get_New_SortInDocH(AC_DocH_ID_)
                        RowNumber += 1

                        If Not AC_DocD_As.Insert_(AC_DocH_ID_, AC_AccountTree_ID_Reverse, -1, -1, -1, Enums.GN_Fix_Systems.Treasury, 0, Tot, DocD_SortInDocH, Fix_AutoDoc, AC_DocD_FK_ID, RowNumber, AC_DocD_Desc, AC_DocD_RowGUID, True) Then GoTo Exit_Function
                    Case AC_AutoDoc.AutoDocMode.UPDATE
                End Select
                ' Reached only when every lookup, check and insert above has passed.
                Result_ = True

            Catch ex As Exception
                ' The error is recorded under this routine's own name, so callers can tell which
                ' variant failed.
                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = Err.Number
                PublicVariables.Err_.ErrRutine = "ERP_DatabaseLayer.Accounting.AC_AutoDoc.TR_ChequePayD_3"
            End Try
Exit_Function:
            Return Result_
        End Function

    End Class
End Namespace
