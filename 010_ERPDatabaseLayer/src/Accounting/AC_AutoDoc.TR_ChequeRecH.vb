' Builds accounting document lines for received cheques. One method records receiving a cheque and
' the other records collecting it. Each reads the cheque data through the treasury data classes
' and looks up mapped account-tree IDs through AC_AccountTree_ForOtherParts. If a required mapping
' comes back as -1, it stops and leaves a message in the shared Err_ field. Otherwise it appends
' balanced pairs of lines to the existing header AC_DocH_ID_, through an AC_DocD built on the
' class's Transaction_ and Connection_. A method returns True only through its explicit Return
' statements; every other exit leaves the preset False, with the reason in Err_.
Imports System.Data.SqlClient
Imports WelmeviaLibrary.WelmeviaConvertation.Convertation
Imports WelmeviaLibrary.WelmeviaValidation.Validating

Imports ERP_Common
Imports ERP_Common.PublicVariables
Imports ERP_Common.Enums

Imports ERP_DatabaseLayer.General

Namespace Accounting

    Partial Public Class AC_AutoDoc


#Region "Nahveh Sodoor ASnad vosool/parkht chek dryaftani"

#Region "Nahveh Sodoor ASnad vosool/parkht ultrrdkh"
        ''' <summary>
        ''' Posts the receipt of one cheque header as a pair of lines. The source is either a
        ''' receipt/payment header (TR_RecPayH_Mode True, using TR_RecPayH_ID_) or the cheque
        ''' itself. The mode decides both the document type and the ID the lines point back to.
        ''' </summary>
        Public Function TR_ChequeRecH_1( _
             ByVal TR_ChequeRecH_ID_ As Int64, _
             ByVal AC_DocH_ID_ As Int64, _
             ByVal AutoDocMode_ As AutoDocMode, _
             ByVal TR_RecPayH_Mode As Boolean, _
             ByVal TR_RecPayH_ID_ As Int64) As Boolean

            ' Presetting the result makes every Exit Function and the Catch path return False;
            ' only the Return statements below report success.
            TR_ChequeRecH_1 = False
            Try

                Dim Amount As Decimal = 0
                Dim GN_Person_ID As Int64 = -1
                Dim TR_Coffer_ID As Int64 = -1

                Dim BankName As String = ""
                Dim ShobeName As String = ""
                Dim BankAccountNo As String = ""
                Dim Serial As String = ""
                Dim TR_Fix_ChequeType_ID As Integer = -1
                Dim TR_GuarantyType_ID As Int64 = -1
                Dim TR_GuarantyTypeObverse_ID As Int64 = -1
                Dim TR_Fix_ChequeRecFromType_ID As TR_Fix_ChequeRecFromType = 0
                Dim AC_AccountTree_ID_Payer As Int64 = -1
                Dim AC_AccountFloat_ID_Payer As Int64 = -1


                '---------------------------------------دریافت اطلاعات چک دریافتی
                Dim TR_ChequeRecH As New Treasury.TR_ChequeRecH
                ' Only the first row is used. Null columns fall back to -1 or an empty string
                ' through GetNumericValue and GetStringValue, so later checks compare against -1.
                Dim dT_TR_ChequeRecH As DataTable = TR_ChequeRecH.Select_By_RowID(TR_ChequeRecH_ID_)
                If dT_TR_ChequeRecH.Rows.Count > 0 Then
                    GN_Person_ID = CLng(GetNumericValue(dT_TR_ChequeRecH.Rows(0)("GN_Person_ID"), -1))
                    TR_Coffer_ID = CLng(GetNumericValue(dT_TR_ChequeRecH.Rows(0)("TR_Coffer_ID"), -1))
                    Amount = CDec(GetNumericValue(dT_TR_ChequeRecH.Rows(0)("Tot"), -1))
                    BankName = GetStringValue(dT_TR_ChequeRecH.Rows(0)("BankName"), "")
                    ShobeName = GetStringValue(dT_TR_ChequeRecH.Rows(0)("ShobeName"), "")
                    BankAccountNo = GetStringValue(dT_TR_ChequeRecH.Rows(0)("BankAccountNo"), "")
                    Serial = GetStringValue(dT_TR_ChequeRecH.Rows(0)("Serial"), "")
                    TR_Fix_ChequeType_ID = CInt(GetNumericValue(dT_TR_ChequeRecH.Rows(0)("TR_Fix_ChequeType_ID"), -1))
                    TR_GuarantyType_ID = CLng(GetNumericValue(dT_TR_ChequeRecH.Rows(0)("TR_GuarantyType_ID"), -1))
                    TR_GuarantyTypeObverse_ID = CLng(GetNumericValue(dT_TR_ChequeRecH.Rows(0)("TR_GuarantyTypeObverse_ID"), -1))
                    TR_Fix_ChequeRecFromType_ID = CInt(GetNumericValue(dT_TR_ChequeRecH.Rows(0)("TR_Fix_ChequeRecFromType_ID"), -1))
                    AC_AccountTree_ID_Payer = CLng(GetNumericValue(dT_TR_ChequeRecH.Rows(0)("AC_AccountTree_ID_Payer"), -1))
                    AC_AccountFloat_ID_Payer = CLng(GetNumericValue(dT_TR_ChequeRecH.Rows(0)("AC_AccountFloat_ID_Payer"), -1))
                Else
                    Err_.ErrDesc = "چک دریافتی یافت نشد"
                    Exit Function
                End If
                '----------------------------------------------------------------

                '---------------------------------------------------------------
                Dim AC_AccountTree_ForOtherParts As New AC_AccountTree_ForOtherParts

                '-----------------------------------------بررسی وجود سر فصل دادی چک دریافتنی تزد صندوق
                Dim AC_AccountTree_ID_ChequeRec_Treasury As Int64 = AC_AccountTree_ForOtherParts.Get_AC_AccountTree_ID(AC_FixFreeParts.TR_TreasuryIDData, TR_Coffer_ID)
                ' A missing received-cheque mapping for the coffer blocks only TypeOne cheques;
                ' TypeTwo cheques post to guarantee accounts and never use it.
                If AC_AccountTree_ID_ChequeRec_Treasury = -1 And TR_Fix_ChequeType_ID = CInt(TR_Fix_ChequeTypes.TypeOne) Then
                    Err_.ErrDesc = "سر فصل مربوط به اسناد دریافتنی تزد صندوق یافت نشد"
                    Exit Function
                End If
                '--------------------------------------بررسی وجود سرفصل اسناد دریافتنی اشخاص شرکتها
                Dim AC_AccountTree_ID_ChequeRec_Person As Int64 = AC_AccountTree_ForOtherParts.Get_AC_AccountTree_ID(AC_FixFreeParts.GN_PersonIDData, GN_Person_ID)
                ' The person mapping is required only when a TypeOne cheque comes from a person; a
                ' TypeFloat source posts to the header's payer account instead.
                If AC_AccountTree_ID_ChequeRec_Person = -1 And TR_Fix_ChequeType_ID = CInt(TR_Fix_ChequeTypes.TypeOne) And TR_Fix_ChequeRecFromType_ID = Enums.TR_Fix_ChequeRecFromType.TypePerson Then
                    Err_.ErrDesc = "سر فصل مربوط به حسابهای دریافتنی اشخاص یا شرکتها یافت نشد"
                    Exit Function
                End If

                '---------------------------------------بررسی وجود سر فصل مربوط به سند انتظامی
                Dim AC_AccountTree_ID_GuarantyType As Int64 = AC_AccountTree_ForOtherParts.Get_AC_AccountTree_ID(AC_FixFreeParts.TR_GuarantyTypeIDData, TR_GuarantyType_ID)
                ' The guarantee-type mapping is required only for TypeTwo cheques, which post it
                ' against its counterpart account.
                If AC_AccountTree_ID_GuarantyType = -1 And TR_Fix_ChequeType_ID = CInt(TR_Fix_ChequeTypes.TypeTwo) Then
                    Err_.ErrDesc = "سر فصل مربوط به اسناد انتظامی نوع تضمین یافت نشد"
                    Exit Function
                End If
                '---------------------------------------بررسی وجود سر فصل مربوط به طرف تضمین سند انتظامی
                Dim AC_AccountTree_ID_GuarantyTypeObverse As Int64 = AC_AccountTree_ForOtherParts.Get_AC_AccountTree_ID(AC_FixFreeParts.TR_GuarantyTypeObverseIDData, TR_GuarantyTypeObverse_ID)
                ' The counterpart mapping is likewise required only for TypeTwo, even though a
                ' TypeFloat source later uses the payer account in its place.
                If AC_AccountTree_ID_GuarantyTypeObverse = -1 And TR_Fix_ChequeType_ID = CInt(TR_Fix_ChequeTypes.TypeTwo) Then
                    Err_.ErrDesc = "سر فصل مربوط به طرف حساب انتظامی نوع طرف تضمین یافت نشد"
                    Exit Function
                End If
                '--------------------------------------------------------------------------------------


                '------------------------------------------------------------------------------------------
                Dim AC_AccountFloat_ID_ChequeRec_Person As Int64 = -1
                ' The person's float goes on the second line. It stays -1 when no person row
                ' exists, and a TypeFloat source replaces it with the payer float.
                Dim GN_Person As New GN_Person
                Dim dT_GN_Person As DataTable = GN_Person.Select_By_RowID(GN_Person_ID)
                If dT_GN_Person.Rows.Count > 0 Then
                    AC_AccountFloat_ID_ChequeRec_Person = CLng(GetNumericValue(dT_GN_Person.Rows(0)("AC_AccountFloat_ID"), -1))
                End If
                '----------------------------------------------------------------------------------------

                '---------------------------------------------------------
                Dim DocTypeNahveSodoor As Enums.AC_Fix_AutoDoc = Nothing
                Dim DocNo As Int64 = -1
                Dim TR_Fix_RecPayTypeID As Integer = -1
                ' Through a receipt/payment header, the document type follows that header's type:
                ' TypeOne gives TR_ReceiptDoc and TypeTwo gives TR_NoticePaymentDoc. If the row is
                ' missing or has another type, TR_Fix_RecPayTypeID stays -1, no case matches, and
                ' the type keeps its initial Nothing, the enum's zero value.
                If TR_RecPayH_Mode = True Then '-----agar az tarigh rasid/alamik entgal sanad anjam shodeh basheh

                    Dim TR_RecPayH As New Treasury.TR_RecPayH
                    Dim dT_TR_RecPayH As DataTable = TR_RecPayH.Select_By_RowID(TR_RecPayH_ID_)
                    If dT_TR_RecPayH.Rows.Count > 0 Then
                        DocNo = CLng(GetNumericValue(dT_TR_RecPayH.Rows(0)("DocNo"), -1))
                        TR_Fix_RecPayTypeID = CInt(GetNumericValue(dT_TR_RecPayH.Rows(0)("TR_Fix_RecPayType_ID"), -1))
                        Dim TR_Fix_RecPayHType_ID As Integer = CInt(GetNumericValue(dT_TR_RecPayH.Rows(0)("TR_Fix_RecPayHType_ID"), -1))
                    End If

                    Select Case TR_Fix_RecPayTypeID
                        Case CInt(TR_Fix_RecPayTypes.TypeOne) 'رسید دریافت
                            DocTypeNahveSodoor = Enums.AC_Fix_AutoDoc.TR_ReceiptDoc
                        Case CInt(TR_Fix_RecPayTypes.TypeTwo) 'اعلامیه پرداخت
                            DocTypeNahveSodoor = Enums.AC_Fix_AutoDoc.TR_NoticePaymentDoc
                    End Select

                End If
                '--------------------------------------------------------

                Dim AC_DocD As New AC_DocD(Transaction_, Connection_)
                Dim SortInDocH As Int64 = 0
                Dim SortInDocD As Int32 = 0

                ' A cheque received on its own, with no receipt header, is tagged
                ' TR_RecChequeHDoc.
                If TR_RecPayH_Mode = False Then   '-----------------------------------agar az tarigh asnad eltializi pardakht anjam shode bashad
                    DocTypeNahveSodoor = Enums.AC_Fix_AutoDoc.TR_RecChequeHDoc
                End If

                Dim AC_UnitID_Selectedd As String = ""
                Dim DocTitle As String = ""
                ' The title is built in a fixed order, with a trailing space after every part: the
                ' receipt phrase, the guarantee word (TypeTwo only), the number word, then Serial,
                ' BankName, ShobeName and BankAccountNo. Empty parts still add their space. For
                ' example, Serial 123, BankName X and empty branch and account give ...123 X
                ' followed by three spaces.
                DocTitle += "دریافت چک "
                If TR_Fix_ChequeType_ID = CInt(TR_Fix_ChequeTypes.TypeTwo) Then
                    DocTitle += "تضمینی "
                End If
                DocTitle += "شماره " + Serial.ToString + " "
                DocTitle += BankName + " "
                DocTitle += ShobeName + " "
                DocTitle += BankAccountNo + " "

                ' Both lines point back to their source record: the receipt header ID in that
                ' mode, otherwise the cheque header ID.
                Dim AC_DocD_FromType_ID As Int64 = -1
                If TR_RecPayH_Mode = True Then
                    AC_DocD_FromType_ID = TR_RecPayH_ID_
                Else
                    AC_DocD_FromType_ID = TR_ChequeRecH_ID_
                End If

                Dim AC_AccountTree_PartBed_ID As Int64 = -1
                Dim AC_AccountTree_PartBes_ID As Int64 = -1

                ' Picks the account for each side of the pair. TypeOne puts the coffer's
                ' received-cheque account against the person account or the payer account. TypeTwo
                ' puts the guarantee-type account against its counterpart or the payer account.
                Select Case TR_Fix_ChequeType_ID

                    Case CInt(TR_Fix_ChequeTypes.TypeOne)
                        If TR_Fix_ChequeRecFromType_ID = CInt(Enums.TR_Fix_ChequeRecFromType.TypePerson) Then
                            AC_AccountTree_PartBed_ID = AC_AccountTree_ID_ChequeRec_Treasury
                            AC_AccountTree_PartBes_ID = AC_AccountTree_ID_ChequeRec_Person
                        ElseIf TR_Fix_ChequeRecFromType_ID = CInt(Enums.TR_Fix_ChequeRecFromType.TypeFloat) Then
                            AC_AccountTree_PartBed_ID = AC_AccountTree_ID_ChequeRec_Treasury
                            AC_AccountTree_PartBes_ID = AC_AccountTree_ID_Payer
                            ' For a float payer, the header's payer float overrides the person
                            ' float, so the second line carries the payer's float.
                            AC_AccountFloat_ID_ChequeRec_Person = AC_AccountFloat_ID_Payer
                        End If

                    Case CInt(TR_Fix_ChequeTypes.TypeTwo)
                        If TR_Fix_ChequeRecFromType_ID = CInt(Enums.TR_Fix_ChequeRecFromType.TypePerson) Then
                            ' A person-source guarantee cheque posts against the counterpart
                            ' account, not the person account, yet the second line still carries
                            ' the person's float.
                            AC_AccountTree_PartBed_ID = AC_AccountTree_ID_GuarantyType
                            AC_AccountTree_PartBes_ID = AC_AccountTree_ID_GuarantyTypeObverse
                        ElseIf TR_Fix_ChequeRecFromType_ID = CInt(Enums.TR_Fix_ChequeRecFromType.TypeFloat) Then
                            AC_AccountTree_PartBed_ID = AC_AccountTree_ID_GuarantyType
                            AC_AccountTree_PartBes_ID = AC_AccountTree_ID_Payer
                            AC_AccountFloat_ID_ChequeRec_Person = AC_AccountFloat_ID_Payer
                        End If

                End Select

                ' Only INSERT writes lines. UPDATE falls through to the final Return True without
                ' writing anything, and any other mode returns True at once.
                Select Case AutoDocMode_
                    Case AutoDocMode.INSERT

                        ' Each line gets its own fresh unique-identifier string as its unit value.
                        AC_UnitID_Selectedd = Functions.Get_UniqueIdentifier().ToString

                        ' Get_New_SortInDocH is queried again before every line, so each line
                        ' takes the next position in the whole document. SortInDocD only counts 1,
                        ' 2 within this call.
                        SortInDocH = AC_DocD.Get_New_SortInDocH(AC_DocH_ID_)
                        SortInDocD = SortInDocD + 1
                        ' The first line takes the PartBed account with no float, Amount in the
                        ' first amount argument and 0 in the second.
                        If AC_DocD.Insert_(AC_DocH_ID_, AC_AccountTree_PartBed_ID, -1, -1, _
                                           -1, Enums.GN_Fix_Systems.Accounting, Amount, 0, SortInDocH, DocTypeNahveSodoor, _
                                           AC_DocD_FromType_ID, SortInDocD, DocTitle, AC_UnitID_Selectedd, True) = False Then
                            Exit Function
                        End If

                        AC_UnitID_Selectedd = Functions.Get_UniqueIdentifier().ToString

                        SortInDocH = AC_DocD.Get_New_SortInDocH(AC_DocH_ID_)
                        SortInDocD = SortInDocD + 1
                        ' The second line mirrors the first: the PartBes account with the chosen
                        ' float, 0 and then Amount. Amount 500 gives 500/0 and 0/500, so the pair
                        ' balances. If this insert fails, the method returns False after the first
                        ' line was already inserted.
                        If AC_DocD.Insert_(AC_DocH_ID_, AC_AccountTree_PartBes_ID, AC_AccountFloat_ID_ChequeRec_Person, -1, _
                                           -1, Enums.GN_Fix_Systems.Accounting, 0, Amount, SortInDocH, DocTypeNahveSodoor, _
                                           AC_DocD_FromType_ID, SortInDocD, DocTitle, AC_UnitID_Selectedd, True) = False Then
                            Exit Function
                        End If

                    Case AutoDocMode.UPDATE
                    Case Else
                        Return True


                End Select

                Return True


            Catch ex As Exception
                ' Records the VB Err object's description and number plus this routine's name in
                ' Err_; the result stays False.
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = CStr(Err.Number)
                Err_.ErrRutine = "ERP_DatabaseLayer.Accounting.AC_AutoDoc.TR_ChequeRecH_1"

            End Try

        End Function
#End Region


#Region "Nahveh Sodoor ASnad vosool/parkht ultrrdkhi"

        ''' <summary>
        ''' Posts the collection of a received cheque. It reads the operation row and then its
        ''' cheque header, and checks the needed mappings. It always appends one closing pair; for
        ''' TypeTwo it first adds four more lines that settle the guarantee and the person.
        ''' </summary>
        Public Function TR_ChequeRecD_1( _
            ByVal TR_ChequeRecD_ID_ As Int64, _
            ByVal AC_DocH_ID_ As Int64, _
            ByVal AutoDocMode_ As AutoDocMode) As Boolean

            TR_ChequeRecD_1 = False

            Try

                Dim Amount As Decimal = 0
                Dim GN_Person_ID As Int64 = -1
                Dim TR_Coffer_ID As Int64 = -1
                ' Two coffers are kept apart. The header's coffer selects the received-cheque
                ' account being cleared; the operation's coffer selects the cash account that
                ' takes the money.
                Dim TR_Coffer_ID_FromTR_ChequeRecH As Int64 = -1

                Dim BankName As String = ""
                Dim ShobeName As String = ""
                Dim BankAccountNo As String = ""
                Dim Serial As String = ""
                Dim TR_Fix_ChequeType_ID As Integer = -1
                Dim TR_GuarantyType_ID As Int64 = -1
                Dim TR_GuarantyTypeObverse_ID As Int64 = -1
                Dim TR_ChequeRecH_ID As Int64 = -1
                Dim TR_Fix_ChequeRecFromType_ID As TR_Fix_ChequeRecFromType = 0
                Dim AC_AccountTree_ID_Payer As Int64 = -1
                Dim AC_AccountFloat_ID_Payer As Int64 = -1

                '---------------------------------------------------
                Dim TR_ChequeRecD As New Treasury.TR_ChequeRecD
                Dim dT_TR_ChequeRecD As DataTable = TR_ChequeRecD.Select_By_RowID(TR_ChequeRecD_ID_)
                ' The operation row supplies the header link, the coffer and the cheque and
                ' guarantee types. Amount, payer, source type and bank details come from the
                ' header read next.
                If dT_TR_ChequeRecD.Rows.Count > 0 Then
                    TR_ChequeRecH_ID = CLng(GetNumericValue(dT_TR_ChequeRecD.Rows(0)("TR_ChequeRecH_ID"), -1))
                    TR_Coffer_ID = CLng(GetNumericValue(dT_TR_ChequeRecD.Rows(0)("TR_Coffer_ID"), -1))
                    TR_Fix_ChequeType_ID = CInt(GetNumericValue(dT_TR_ChequeRecD.Rows(0)("TR_Fix_ChequeType_ID"), -1))
                    TR_GuarantyType_ID = CLng(GetNumericValue(dT_TR_ChequeRecD.Rows(0)("TR_GuarantyType_ID"), -1))
                    TR_GuarantyTypeObverse_ID = CLng(GetNumericValue(dT_TR_ChequeRecD.Rows(0)("TR_GuarantyTypeObverse_ID"), -1))
                Else
                    Err_.ErrDesc = "عملیات چک دریافتی یافت نشد"
                    Exit Function
                End If
                '------------------------------------------------------

                '----------------------------------------
                Dim TR_ChequeRecH As New Treasury.TR_ChequeRecH
                Dim dT_TR_ChequeRecH As DataTable = TR_ChequeRecH.Select_By_RowID(TR_ChequeRecH_ID)
                ' Without a header row the method stops with a message and returns False before
                ' any mapping lookup.
                If dT_TR_ChequeRecH.Rows.Count > 0 Then
                    GN_Person_ID = CLng(GetNumericValue(dT_TR_ChequeRecH.Rows(0)("GN_Person_ID"), -1))
                    TR_Coffer_ID_FromTR_ChequeRecH = CLng(GetNumericValue(dT_TR_ChequeRecH.Rows(0)("TR_Coffer_ID"), -1))
                    TR_Fix_ChequeRecFromType_ID = CInt(GetNumericValue(dT_TR_ChequeRecH.Rows(0)("TR_Fix_ChequeRecFromType_ID"), -1))
                    AC_AccountTree_ID_Payer = CLng(GetNumericValue(dT_TR_ChequeRecH.Rows(0)("AC_AccountTree_ID_Payer"), -1))
                    AC_AccountFloat_ID_Payer = CLng(GetNumericValue(dT_TR_ChequeRecH.Rows(0)("AC_AccountFloat_ID_Payer"), -1))
                    Amount = CDec(GetNumericValue(dT_TR_ChequeRecH.Rows(0)("Tot"), -1))
                    BankName = GetStringValue(dT_TR_ChequeRecH.Rows(0)("BankName"), "")
                    ShobeName = GetStringValue(dT_TR_ChequeRecH.Rows(0)("ShobeName"), "")
                    BankAccountNo = GetStringValue(dT_TR_ChequeRecH.Rows(0)("BankAccountNo"), "")
                    Serial = GetStringValue(dT_TR_ChequeRecH.Rows(0)("Serial"), "")
                Else
                    Err_.ErrDesc = "چک دریافتی یافت نشد"
                    Exit Function
                End If
                '------------------------------------------------

                '-------------------------------------------------------
                Dim AC_AccountTree_ForOtherParts As New AC_AccountTree_ForOtherParts

                '-----------------------------------------------------بررسی وجود سر فصل دادی چک دریافتنی تزد صندوق
                Dim AC_AccountTree_ID_ChequeRec_Treasury As Int64 = AC_AccountTree_ForOtherParts.Get_AC_AccountTree_ID(AC_FixFreeParts.TR_TreasuryIDData, TR_Coffer_ID_FromTR_ChequeRecH)
                ' Unlike in the receipt method, both coffer mappings are required for every cheque
                ' type, because the closing pair always uses them.
                If AC_AccountTree_ID_ChequeRec_Treasury = -1 Then
                    Err_.ErrDesc = "سر فصل مربوط به اسناد دریافتنی تزد صندوق یافت نشد"
                    Exit Function
                End If
                '--------------------------------------------------بررسی وجود سر فصل دادی مربوط به موجودی صندوق 
                Dim AC_AccountTree_ID_Treasury As Int64 = AC_AccountTree_ForOtherParts.Get_AC_AccountTree_ID(AC_FixFreeParts.TR_CofferIDData, TR_Coffer_ID)
                ' This looks up the cash account by the operation's coffer through
                ' TR_CofferIDData, not by the header's coffer through TR_TreasuryIDData.
                If AC_AccountTree_ID_Treasury = -1 Then
                    Err_.ErrDesc = "سر فصل مربوط به موجودی صندوق یافت نشد"
                    Exit Function
                End If
                '------------------------------------------------------------------------
                '---------------------------------------بررسی وجود سر فصل مربوط به سند انتظامی
                Dim AC_AccountTree_ID_GuarantyType As Int64 = AC_AccountTree_ForOtherParts.Get_AC_AccountTree_ID(AC_FixFreeParts.TR_GuarantyTypeIDData, TR_GuarantyType_ID)
                ' The guarantee mappings matter only for TypeTwo, whose extra block posts them in
                ' reverse of the receipt method's pair.
                If AC_AccountTree_ID_GuarantyType = -1 And TR_Fix_ChequeType_ID = CInt(TR_Fix_ChequeTypes.TypeTwo) Then
                    Err_.ErrDesc = "سر فصل مربوط به اسناد انتظامی نوع تضمین یافت نشد"
                    Exit Function
                End If
                '---------------------------------------بررسی وجود سر فصل مربوط به طرف تضمین سند انتظامی
                Dim AC_AccountTree_ID_GuarantyTypeObverse As Int64 = AC_AccountTree_ForOtherParts.Get_AC_AccountTree_ID(AC_FixFreeParts.TR_GuarantyTypeObverseIDData, TR_GuarantyTypeObverse_ID)
                If AC_AccountTree_ID_GuarantyTypeObverse = -1 And TR_Fix_ChequeType_ID = CInt(TR_Fix_ChequeTypes.TypeTwo) Then
                    Err_.ErrDesc = "سر فصل مربوط به طرف حساب انتظامی نوع طرف تضمین یافت نشد"
                    Exit Function
                End If
                '--------------------------------------بررسی وجود سرفصل اسناد دریافتنی اشخاص شرکتها
                Dim AC_AccountTree_ID_Person As Int64 = AC_AccountTree_ForOtherParts.Get_AC_AccountTree_ID(AC_FixFreeParts.GN_PersonIDData, GN_Person_ID)
                ' Needed only for a TypeTwo cheque not received from a float payer, the only
                ' path that posts to the person's account.
                If AC_AccountTree_ID_Person = -1 And TR_Fix_ChequeType_ID = CInt(TR_Fix_ChequeTypes.TypeTwo) And TR_Fix_ChequeRecFromType_ID <> Enums.TR_Fix_ChequeRecFromType.TypeFloat Then
                    Err_.ErrDesc = "سر فصل مربوط به حسابهای دریافتنی اشخاص یا شرکتها یافت نشد"
                    Exit Function
                End If
                '-------------------------------------------------------------------------------------


                '--------------------------------------------------------------------------------------------------------
                Dim AC_AccountFloat_ID_Person As Int64 = -1
                ' The person float defaults to -1 without a person row. It is used only on the
                ' counterpart and person lines of the TypeTwo block.
                Dim GN_Person As New GN_Person
                Dim dT_GN_Person As DataTable = GN_Person.Select_By_RowID(GN_Person_ID)
                If dT_GN_Person.Rows.Count > 0 Then
                    AC_AccountFloat_ID_Person = CLng(GetNumericValue(dT_GN_Person.Rows(0)("AC_AccountFloat_ID"), -1))
                End If
                ' For a TypeFloat source the receipt posted to the payer's account, so the
                ' collection lines use the payer account and float from the cheque header.
                If TR_Fix_ChequeRecFromType_ID = Enums.TR_Fix_ChequeRecFromType.TypeFloat Then
                    ' Both the counterpart and the person account become the payer account. The
                    ' TypeTwo block's first and fourth lines then post the same account and float
                    ' in opposite columns, netting to zero.
                    AC_AccountTree_ID_GuarantyTypeObverse = AC_AccountTree_ID_Payer
                    AC_AccountTree_ID_Person = AC_AccountTree_ID_Payer
                    AC_AccountFloat_ID_Person = AC_AccountFloat_ID_Payer
                End If
                '---------------------------------------------------------------------------------------


                Dim AC_DocD As New AC_DocD(Transaction_, Connection_)
                Dim SortInDocH As Int64 = 0
                Dim SortInDocD As Int32 = 0

                ' Every line shares TR_RecChequeDDoc and points back to the operation ID
                ' TR_ChequeRecD_ID_, not to the header.
                Dim DocType As Enums.AC_Fix_AutoDoc = Enums.AC_Fix_AutoDoc.TR_RecChequeDDoc

                Dim AC_UnitID_Selectedd As String = ""
                Dim DocTitle As String = ""
                DocTitle += "وصول چک "
                If TR_Fix_ChequeType_ID = CInt(TR_Fix_ChequeTypes.TypeTwo) Then
                    DocTitle += "تضمینی "
                End If
                DocTitle += "شماره " + Serial.ToString + " "
                DocTitle += BankName + " "
                DocTitle += ShobeName + " "
                DocTitle += BankAccountNo + " "

                Select Case AutoDocMode_
                    Case AutoDocMode.INSERT

                        ' The TypeTwo block posts four lines in order: counterpart in the first
                        ' amount column, guarantee type in the second, received-cheque account in
                        ' the first, person in the second. The first two reverse the receipt
                        ' method's guarantee pair.
                        If TR_Fix_ChequeType_ID = CInt(TR_Fix_ChequeTypes.TypeTwo) Then

                            AC_UnitID_Selectedd = Functions.Get_UniqueIdentifier().ToString

                            SortInDocH = AC_DocD.Get_New_SortInDocH(AC_DocH_ID_)
                            SortInDocD = SortInDocD + 1
                            If AC_DocD.Insert_(AC_DocH_ID_, AC_AccountTree_ID_GuarantyTypeObverse, AC_AccountFloat_ID_Person, -1, _
                                               -1, Enums.GN_Fix_Systems.Accounting, Amount, 0, SortInDocH, DocType, _
                                               TR_ChequeRecD_ID_, SortInDocD, DocTitle, AC_UnitID_Selectedd, True) = False Then
                                Exit Function
                            End If

                            AC_UnitID_Selectedd = Functions.Get_UniqueIdentifier().ToString

                            SortInDocH = AC_DocD.Get_New_SortInDocH(AC_DocH_ID_)
                            SortInDocD = SortInDocD + 1
                            If AC_DocD.Insert_(AC_DocH_ID_, AC_AccountTree_ID_GuarantyType, -1, -1, _
                                               -1, Enums.GN_Fix_Systems.Accounting, 0, Amount, SortInDocH, DocType, _
                                               TR_ChequeRecD_ID_, SortInDocD, DocTitle, AC_UnitID_Selectedd, True) = False Then
                                Exit Function
                            End If

                            AC_UnitID_Selectedd = Functions.Get_UniqueIdentifier().ToString

                            SortInDocH = AC_DocD.Get_New_SortInDocH(AC_DocH_ID_)
                            SortInDocD = SortInDocD + 1
                            ' With Amount 500, the received-cheque account gets 500 here and 500
                            ' in the other column in the closing pair. It nets to zero, so for
                            ' TypeTwo the money effectively moves from the person account to the
                            ' coffer.
                            If AC_DocD.Insert_(AC_DocH_ID_, AC_AccountTree_ID_ChequeRec_Treasury, -1, -1, _
                                               -1, Enums.GN_Fix_Systems.Accounting, Amount, 0, SortInDocH, DocType, _
                                               TR_ChequeRecD_ID_, SortInDocD, DocTitle, AC_UnitID_Selectedd, True) = False Then
                                Exit Function
                            End If

                            AC_UnitID_Selectedd = Functions.Get_UniqueIdentifier().ToString

                            SortInDocH = AC_DocD.Get_New_SortInDocH(AC_DocH_ID_)
                            SortInDocD = SortInDocD + 1
                            If AC_DocD.Insert_(AC_DocH_ID_, AC_AccountTree_ID_Person, AC_AccountFloat_ID_Person, -1, _
                                               -1, Enums.GN_Fix_Systems.Accounting, 0, Amount, SortInDocH, DocType, _
                                               TR_ChequeRecD_ID_, SortInDocD, DocTitle, AC_UnitID_Selectedd, True) = False Then
                                Exit Function
                            End If

                        End If


                        ' Every cheque type ends with this pair: the operation coffer's cash
                        ' account in the first amount column against the header coffer's
                        ' received-cheque account in the second. SortInDocD continues from the
                        ' TypeTwo block, giving 5 and 6 there and 1 and 2 otherwise.
                        AC_UnitID_Selectedd = Functions.Get_UniqueIdentifier().ToString

                        SortInDocH = AC_DocD.Get_New_SortInDocH(AC_DocH_ID_)
                        SortInDocD = SortInDocD + 1
                        If AC_DocD.Insert_(AC_DocH_ID_, AC_AccountTree_ID_Treasury, -1, -1, _
                                           -1, Enums.GN_Fix_Systems.Accounting, Amount, 0, SortInDocH, DocType, _
                                           TR_ChequeRecD_ID_, SortInDocD, DocTitle, AC_UnitID_Selectedd, True) = False Then
                            ' A failure here returns False even though earlier lines of this call
                            ' are already inserted.
                            Exit Function
                        End If

                        AC_UnitID_Selectedd = Functions.Get_UniqueIdentifier().ToString

                        SortInDocH = AC_DocD.Get_New_SortInDocH(AC_DocH_ID_)
                        SortInDocD = SortInDocD + 1
                        If AC_DocD.Insert_(AC_DocH_ID_, AC_AccountTree_ID_ChequeRec_Treasury, -1, -1, _
                                           -1, Enums.GN_Fix_Systems.Accounting, 0, Amount, SortInDocH, DocType, _
                                           TR_ChequeRecD_ID_, SortInDocD, DocTitle, AC_UnitID_Selectedd, True) = False Then
                            Exit Function
                        End If

                    ' UPDATE writes nothing and falls through to the final Return True; any other
                    ' mode returns True at once.
                    Case AutoDocMode.UPDATE
                    Case Else
                        Return True


                End Select

                Return True


            Catch ex As Exception
                ' Records the VB Err object's description and number plus this routine's name in
                ' Err_; the preset False stays the result.
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = CStr(Err.Number)
                Err_.ErrRutine = "ERP_DatabaseLayer.Accounting.AC_AutoDoc.TR_ChequeRecD_1"

            End Try

        End Function
#End Region

#End Region

    End Class

End Namespace
