' Turns one treasury record into two mirrored accounting document lines under an existing document
' header. Each function follows the same path. It reads the source row and any header rows by ID
' and resolves two account-tree IDs through AC_AccountTree_ForOtherParts. Where a person is
' involved, it fetches that person's floating account. It then picks the AutoDoc kind and the
' foreign key, depending on whether a receipt/payment header drives the call. In INSERT mode it
' writes two AC_DocD rows of the same amount through the class-level Transaction_ and Connection_.
' Every failure is reported through the shared Err_ object, and the function returns False.
Imports System.Data.SqlClient
Imports ERP_Common
Imports ERP_Common.PublicVariables
Imports ERP_Common.Enums
Imports ERP_DatabaseLayer.Treasury
Imports ERP_DatabaseLayer.General
Imports WelmeviaLibrary.WelmeviaValidation.Validating

Namespace Accounting
Partial Public Class AC_AutoDoc

#Region "TR_SafteD"

    ''' <summary>
    ''' Reads a TR_SafteD row, follows it to its TR_SafteH header for the amount, serial and person,
    ''' and resolves two account-tree IDs from that header's guaranty type and obverse type. It then
    ''' writes a line on the guaranty-type account and a mirrored line on the obverse account, which
    ''' also carries the person's floating account. Returns True only when control reaches the end
    ''' of the Try without an early exit or exception.
    ''' </summary>
    Public Function TR_SafteD_2(ByVal TR_SafteD_ID_ As Long, _
                                ByVal AC_DocH_ID_ As Long, _
                                ByVal AutoDocMode_ As AutoDocMode, _
                                ByVal TR_RecPayH_Mode As Boolean, _
                                ByVal TR_RecPayH_ID_ As Long) As Boolean

        ' Assigning the function name sets the default result. Each Exit Try below leaves this
        ' False in place, so the caller gets False with Err_.ErrDesc already set to the reason.
        TR_SafteD_2 = False

        Try
            Dim Tot As Decimal = 0
            Dim TR_GuarantyTypeID_ As Long = -1
            Dim TR_GuarantyTypeObverseID_ As Long = -1
            Dim Serial_ As String = ""
            Dim Seri_ As String = ""
            Dim GN_PersonID_ As Long = -1
            Dim tr_saftehID As Long = -1

            Dim tr_saftedTable As New TR_SafteD
            ' Only the first returned row is read. The detail row supplies nothing but the header
            ' ID used for the next lookup.
            Dim saftedDT As DataTable = tr_saftedTable.Select_By_RowID(TR_SafteD_ID_)
            If saftedDT.Rows.Count > 0 Then
                ' A null header ID becomes -1 and is still passed to the header select, so a
                ' detail row without a header fails at the header check rather than here.
                tr_saftehID = GetNumericValue(saftedDT.Rows(0).Item("TR_SafteH_ID"), -1)
            Else
                Err_.ErrDesc = "عملیات سفته پرداختی یافت نشد"
                Exit Try
            End If

            Dim tr_saftehTable As New TR_SafteH
            Dim saftehDT As DataTable = tr_saftehTable.Select_By_RowID(tr_saftehID)
            If saftehDT.Rows.Count > 0 Then
                ' Null values fall back to -1 for IDs and amounts, and to an empty string for
                ' Serial and Seri.
                TR_GuarantyTypeID_ = GetNumericValue(saftehDT.Rows(0).Item("TR_GuarantyType_ID"), -1)
                TR_GuarantyTypeObverseID_ = GetNumericValue(saftehDT.Rows(0).Item("TR_GuarantyTypeObverse_ID"), -1)
                Serial_ = GetStringValue(saftehDT.Rows(0).Item("Serial"), "")
                Seri_ = GetStringValue(saftehDT.Rows(0).Item("Seri"), "")
                Tot = GetNumericValue(saftehDT.Rows(0).Item("Tot"), -1)
                GN_PersonID_ = GetNumericValue(saftehDT.Rows(0).Item("GN_Person_ID"), -1)
            Else
                Err_.ErrDesc = "سفته پرداختی یافت نشد"
                Exit Try
            End If

            Dim AC_AccountTree_ForOtherParts_ As New AC_AccountTree_ForOtherParts
            ' The lookup key 8 is paired with the guaranty type ID. A result of -1 means no
            ' account mapping exists, and the function stops before writing anything.
            Dim AC_AccountTree_ID_guarantytype_ As Long = AC_AccountTree_ForOtherParts_.Get_AC_AccountTree_ID(8, TR_GuarantyTypeID_)
            If AC_AccountTree_ID_guarantytype_ = -1 Then
                Err_.ErrDesc = "سر فصل مربوط به اسناد انتظامی نوع تضمین یافت نشد"
                Exit Try
            End If

            ' The same lookup with key 9 and the obverse type ID resolves the account for the
            ' second line.
            Dim AC_AccountTree_ID_guarantytypeobverse_ As Long = AC_AccountTree_ForOtherParts_.Get_AC_AccountTree_ID(9, TR_GuarantyTypeObverseID_)
            If AC_AccountTree_ID_guarantytypeobverse_ = -1 Then
                Err_.ErrDesc = "سر فصل مربوط به طرف حساب انتظامی نوع طرف تضمین یافت نشد"
                Exit Try
            End If

            Dim AC_AccountFloat_ID_ As Long = -1
            Dim AC_AccountFloat_Table As New GN_Person
            ' A missing person does not stop the function. AC_AccountFloat_ID_ then stays -1, and
            ' the second line is written with -1 as its floating account.
            Dim AC_AccountFloat_DT As DataTable = AC_AccountFloat_Table.Select_By_RowID(GN_PersonID_)
            If AC_AccountFloat_DT.Rows.Count > 0 Then
                AC_AccountFloat_ID_ = GetNumericValue(AC_AccountFloat_DT.Rows(0).Item("AC_AccountFloat_ID"), -1)
            End If

            Dim AutoDoc_ As Enums.AC_Fix_AutoDoc = Nothing
            Dim RecPayH_DocNo_ As Long = -1
            Dim RecPayH_Type_ As Int32 = -1
            Dim RecPayH_PardakhtType_ As Int32 = -1
            ' In receipt/payment-header mode, the header's TR_Fix_RecPayType_ID picks the AutoDoc
            ' kind. Type 1 and type 2 each map to their own enum value, which is the same pair
            ' used by every function in this file.
            If TR_RecPayH_Mode = True Then
                Dim RecPayH_Table As New TR_RecPayH
                Dim RecPayH_DT As DataTable = RecPayH_Table.Select_By_RowID(TR_RecPayH_ID_)
                If RecPayH_DT.Rows.Count > 0 Then
                    RecPayH_DocNo_ = GetNumericValue(RecPayH_DT.Rows(0).Item("DocNo"), -1)
                    RecPayH_Type_ = GetNumericValue(RecPayH_DT.Rows(0).Item("TR_Fix_RecPayType_ID"), -1)
                    RecPayH_PardakhtType_ = GetNumericValue(RecPayH_DT.Rows(0).Item("TR_Fix_RecPayHType_ID"), -1)
                End If

                Select Case RecPayH_Type_
                    Case 1
                        Dim rpDesc As String = "رسید دریافت شماره " & RecPayH_DocNo_.ToString & " "
                        AutoDoc_ = Enums.AC_Fix_AutoDoc._22_31__رسید_واریز_نقدی_به_بانک
                    Case 2
                        Dim rpDesc As String = "اعلامیه پرداخت شماره " & RecPayH_DocNo_.ToString & " "
                        AutoDoc_ = Enums.AC_Fix_AutoDoc._21_30__اعلامیه_واریز_نقدی_به_بانک
                End Select
            End If

            ' Only this object is given the class-level Transaction_ and Connection_. The lookup
            ' objects above are constructed without arguments, so both inserts share the caller's
            ' transaction while the reads do not take it as an argument.
            Dim AC_DocD_ As New AC_DocD(Transaction_, Connection_)
            Dim SortInDocH_ As Long = 0
            Dim PRI_ As Integer = 0
            ' Outside header mode, the AutoDoc kind is fixed for this operation. In header mode,
            ' AutoDoc_ keeps whatever the type switch above set.
            If TR_RecPayH_Mode = False Then
                AutoDoc_ = Enums.AC_Fix_AutoDoc.TR_SafteD_424
            End If

            Dim RecordUniqueID As String = ""
            Dim TextLine_ As String = ""

            ' One description is built once and reused for both lines. Serial and Seri are
            ' appended, each followed by a space.
            TextLine_ &= "استرداد سفته پرداختی " & _
                         "به سریال " & Serial_.ToString & " " & _
                         Seri_ & " "

            ' FK_ID and AutoDoc_ are both chosen by TR_RecPayH_Mode, so the lines point at the
            ' receipt/payment header together with a header-mode AutoDoc kind, or at the detail
            ' row together with the fixed kind.
            Dim FK_ID As Long = -1
            If TR_RecPayH_Mode = True Then
                FK_ID = TR_RecPayH_ID_
            Else
                FK_ID = TR_SafteD_ID_
            End If

            Select Case AutoDocMode_
                Case AutoDocMode.INSERT
                    ' Each line gets its own unique identifier. The value is regenerated before
                    ' the second insert, so the two lines never share one.
                    RecordUniqueID = Functions.Get_UniqueIdentifier.ToString

                    ' کد طرف حساب / اسناد انتظامی نوع تضمین
                    SortInDocH_ = AC_DocD_.Get_New_SortInDocH(AC_DocH_ID_)
                    ' PRI_ numbers the lines written by this call, so the first line gets 1 and
                    ' the second gets 2.
                    PRI_ += 1
                    ' The first line goes on the guaranty-type account with no floating account.
                    ' For example, with Tot = 1,000,000 it carries (1,000,000, 0) in the two
                    ' amount arguments, and the second line carries (0, 1,000,000), so the two
                    ' lines offset each other.
                    If AC_DocD_.Insert_(AC_DocH_ID_, _
                                        AC_AccountTree_ID_guarantytype_, _
                                        -1, _
                                        -1, _
                                        -1, _
                                        Enums.GN_Fix_Systems.Financial_Documents, _
                                        Tot, _
                                        0, _
                                        SortInDocH_, _
                                        AutoDoc_, _
                                        FK_ID, _
                                        PRI_, _
                                        TextLine_, _
                                        RecordUniqueID, _
                                        True) = False Then Exit Try

                    RecordUniqueID = Functions.Get_UniqueIdentifier.ToString

                    ' کد طرف حساب / اسناد انتظامی نوع طرف تضمین
                    SortInDocH_ = AC_DocD_.Get_New_SortInDocH(AC_DocH_ID_)
                    PRI_ += 1
                    ' The second line goes on the obverse account and is the only line in this
                    ' function that carries the person's floating account.
                    If AC_DocD_.Insert_(AC_DocH_ID_, _
                                        AC_AccountTree_ID_guarantytypeobverse_, _
                                        AC_AccountFloat_ID_, _
                                        -1, _
                                        -1, _
                                        Enums.GN_Fix_Systems.Financial_Documents, _
                                        0, _
                                        Tot, _
                                        SortInDocH_, _
                                        AutoDoc_, _
                                        FK_ID, _
                                        PRI_, _
                                        TextLine_, _
                                        RecordUniqueID, _
                                        True) = False Then Exit Try

                Case AutoDocMode.UPDATE

            End Select

            ' This is reached only when no Exit Try fired and no exception was thrown.
            Return True

        Catch ex As Exception
            ' The Visual Basic Err object carries the exception's description and number. Together
            ' with the fixed routine name, they identify which auto-document function failed.
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = "ERP_DatabaseLayer.Accounting.AC_AutoDoc.TR_SafteD_2"
            End With
        End Try

    End Function

#End Region

#Region "TR_Cash"

    ''' <summary>
    ''' Reads a TR_Cash row and resolves the coffer account (key 5 with the coffer ID) and the
    ''' person's account (key 3 with the person ID). It writes the coffer line with the amount in
    ''' the first amount argument, and the person line with the amount in the second argument plus
    ''' the person's floating account.
    ''' </summary>
    Public Function TR_Cash_1(ByVal TR_Cash_ID_ As Long, _
                              ByVal AC_DocH_ID_ As Long, _
                              ByVal AutoDocMode_ As AutoDocMode, _
                              ByVal TR_RecPayH_Mode As Boolean, _
                              ByVal TR_RecPayH_ID_ As Long) As Boolean

        TR_Cash_1 = False

        Try
            Dim Tot As Decimal = 0
            Dim GN_PersonID_ As Long = -1
            Dim TR_CofferID_ As Long = -1
            Dim DocNo As Long = 0

            Dim tr_cashTable As New TR_Cash
            Dim tr_cashDT As DataTable = tr_cashTable.Select_By_RowID(TR_Cash_ID_)
            ' Unlike the promissory-note path there is no header hop. Person, coffer, document
            ' number and amount all come from the first row of the cash record.
            If tr_cashDT.Rows.Count > 0 Then
                GN_PersonID_ = GetNumericValue(tr_cashDT.Rows(0).Item("GN_Person_ID"), -1)
                TR_CofferID_ = GetNumericValue(tr_cashDT.Rows(0).Item("TR_Coffer_ID"), -1)
                DocNo = GetNumericValue(tr_cashDT.Rows(0).Item("DocNo"), -1)
                Tot = GetNumericValue(tr_cashDT.Rows(0).Item("Tot"), -1)
            Else
                Err_.ErrDesc = "برگه دریافت نقدی یافت نشد"
                Exit Try
            End If

            Dim AC_AccountTree_ForOtherParts_ As New AC_AccountTree_ForOtherParts
            ' Key 5 paired with the coffer ID gives the coffer's account. A result of -1 stops the
            ' function before any line is written.
            Dim AC_AccountTree_ID_coffer_ As Long = AC_AccountTree_ForOtherParts_.Get_AC_AccountTree_ID(5, TR_CofferID_)
            If AC_AccountTree_ID_coffer_ = -1 Then
                Err_.ErrDesc = "سر فصل مربوط به موجودی صندوق یافت نشد"
                Exit Try
            End If

            ' Key 3 paired with the person ID gives the second account. Both account lookups must
            ' succeed before any insert happens, so a missing mapping never leaves a half-written
            ' pair.
            Dim AC_AccountTree_ID_recchi_ As Long = AC_AccountTree_ForOtherParts_.Get_AC_AccountTree_ID(3, GN_PersonID_)
            If AC_AccountTree_ID_recchi_ = -1 Then
                Err_.ErrDesc = "سر فصل مربوط به حسابهای دریافتنی شخص یا شرکت  یافت نشد"
                Exit Try
            End If

            Dim AC_AccountFloat_ID_ As Long = -1
            Dim AC_AccountFloat_Table As New GN_Person
            ' The floating account is optional here as well. When the person row is missing, the
            ' person line is written with -1.
            Dim AC_AccountFloat_DT As DataTable = AC_AccountFloat_Table.Select_By_RowID(GN_PersonID_)
            If AC_AccountFloat_DT.Rows.Count > 0 Then
                AC_AccountFloat_ID_ = GetNumericValue(AC_AccountFloat_DT.Rows(0).Item("AC_AccountFloat_ID"), -1)
            End If

            Dim AutoDoc_ As Enums.AC_Fix_AutoDoc = Nothing
            Dim RecPayH_DocNo_ As Long = -1
            Dim RecPayH_Type_ As Int32 = -1
            Dim RecPayH_PardakhtType_ As Int32 = -1
            ' The header is read only to choose the AutoDoc kind. Its document number is not used
            ' in the line text, which is built from the cash record's own DocNo.
            If TR_RecPayH_Mode = True Then
                Dim RecPayH_Table As New TR_RecPayH
                Dim RecPayH_DT As DataTable = RecPayH_Table.Select_By_RowID(TR_RecPayH_ID_)
                If RecPayH_DT.Rows.Count > 0 Then
                    RecPayH_DocNo_ = GetNumericValue(RecPayH_DT.Rows(0).Item("DocNo"), -1)
                    RecPayH_Type_ = GetNumericValue(RecPayH_DT.Rows(0).Item("TR_Fix_RecPayType_ID"), -1)
                    RecPayH_PardakhtType_ = GetNumericValue(RecPayH_DT.Rows(0).Item("TR_Fix_RecPayHType_ID"), -1)
                End If

                Select Case RecPayH_Type_
                    Case 1
                        Dim rpDesc As String = "رسید دریافت شماره " & RecPayH_DocNo_.ToString & " "
                        AutoDoc_ = Enums.AC_Fix_AutoDoc._22_31__رسید_واریز_نقدی_به_بانک
                    Case 2
                        Dim rpDesc As String = "اعلامیه پرداخت شماره " & RecPayH_DocNo_.ToString & " "
                        AutoDoc_ = Enums.AC_Fix_AutoDoc._21_30__اعلامیه_واریز_نقدی_به_بانک
                End Select
            End If

            ' The writer shares the class-level transaction and connection, so both lines of the
            ' pair go through the same transaction as the caller's other document work.
            Dim AC_DocD_ As New AC_DocD(Transaction_, Connection_)
            Dim SortInDocH_ As Long = 0
            Dim PRI_ As Integer = 0
            If TR_RecPayH_Mode = False Then
                AutoDoc_ = Enums.AC_Fix_AutoDoc.TR_Cash_425
            End If

            Dim RecordUniqueID As String = ""
            Dim TextLine_ As String = ""

            ' The document number read from the cash row is appended to the description. A null
            ' DocNo therefore shows up as -1 in the text.
            TextLine_ &= "دریافت نقدی به شماره برگه " & DocNo.ToString & " "

            Dim FK_ID As Long = -1
            If TR_RecPayH_Mode = True Then
                FK_ID = TR_RecPayH_ID_
            Else
                ' Without a receipt/payment header, the lines point back to the cash record
                ' itself.
                FK_ID = TR_Cash_ID_
            End If

            Select Case AutoDocMode_
                Case AutoDocMode.INSERT
                    RecordUniqueID = Functions.Get_UniqueIdentifier.ToString

                    ' صندوق
                    SortInDocH_ = AC_DocD_.Get_New_SortInDocH(AC_DocH_ID_)
                    PRI_ += 1
                    ' The coffer line comes first and receives the amount in the first amount
                    ' argument, with no floating account attached.
                    If AC_DocD_.Insert_(AC_DocH_ID_, _
                                        AC_AccountTree_ID_coffer_, _
                                        -1, _
                                        -1, _
                                        -1, _
                                        Enums.GN_Fix_Systems.Financial_Documents, _
                                        Tot, _
                                        0, _
                                        SortInDocH_, _
                                        AutoDoc_, _
                                        FK_ID, _
                                        PRI_, _
                                        TextLine_, _
                                        RecordUniqueID, _
                                        True) = False Then Exit Try

                    RecordUniqueID = Functions.Get_UniqueIdentifier.ToString

                    ' حسابهای دریافتنی
                    SortInDocH_ = AC_DocD_.Get_New_SortInDocH(AC_DocH_ID_)
                    PRI_ += 1
                    ' The person line takes the amount in the second amount argument. For example,
                    ' with Tot = 300 the pair is coffer (300, 0) and person (0, 300).
                    If AC_DocD_.Insert_(AC_DocH_ID_, _
                                        AC_AccountTree_ID_recchi_, _
                                        AC_AccountFloat_ID_, _
                                        -1, _
                                        -1, _
                                        Enums.GN_Fix_Systems.Financial_Documents, _
                                        0, _
                                        Tot, _
                                        SortInDocH_, _
                                        AutoDoc_, _
                                        FK_ID, _
                                        PRI_, _
                                        TextLine_, _
                                        RecordUniqueID, _
                                        True) = False Then Exit Try

                Case AutoDocMode.UPDATE

            End Select

            ' True here means that the lines for the requested mode were handled without any
            ' lookup or insert failing.
            Return True

        Catch ex As Exception
            ' Err_ is class-level state, so the caller reads the failure details from it after
            ' seeing False.
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = "ERP_DatabaseLayer.Accounting.AC_AutoDoc.TR_Cash_1"
            End With
        End Try

    End Function

    ''' <summary>
    ''' Follows the same steps as TR_Cash_1, but resolves the person's account with key 4 instead of
    ''' 3 and reverses the line order and sides. The person line comes first with the amount in the
    ''' first amount argument, and the coffer line second with the amount in the second argument.
    ''' </summary>
    Public Function TR_Cash_2(ByVal TR_Cash_ID_ As Long, _
                              ByVal AC_DocH_ID_ As Long, _
                              ByVal AutoDocMode_ As AutoDocMode, _
                              ByVal TR_RecPayH_Mode As Boolean, _
                              ByVal TR_RecPayH_ID_ As Long) As Boolean

        TR_Cash_2 = False

        Try
            Dim Tot As Decimal = 0
            Dim GN_PersonID_ As Long = -1
            Dim TR_CofferID_ As Long = -1
            Dim DocNo As Long = 0

            Dim tr_cashTable As New TR_Cash
            Dim tr_cashDT As DataTable = tr_cashTable.Select_By_RowID(TR_Cash_ID_)
            ' The record is read through the same TR_Cash table used for receipts. This function
            ' differs only in the person-account key, the fixed AutoDoc kind, the description
            ' prefix and the sides of the lines.
            If tr_cashDT.Rows.Count > 0 Then
                GN_PersonID_ = GetNumericValue(tr_cashDT.Rows(0).Item("GN_Person_ID"), -1)
                TR_CofferID_ = GetNumericValue(tr_cashDT.Rows(0).Item("TR_Coffer_ID"), -1)
                DocNo = GetNumericValue(tr_cashDT.Rows(0).Item("DocNo"), -1)
                Tot = GetNumericValue(tr_cashDT.Rows(0).Item("Tot"), -1)
            Else
                Err_.ErrDesc = "برگه پرداخت نقدی یافت نشد"
                Exit Try
            End If

            Dim AC_AccountTree_ForOtherParts_ As New AC_AccountTree_ForOtherParts
            Dim AC_AccountTree_ID_coffer_ As Long = AC_AccountTree_ForOtherParts_.Get_AC_AccountTree_ID(5, TR_CofferID_)
            If AC_AccountTree_ID_coffer_ = -1 Then
                Err_.ErrDesc = "سر فصل مربوط به موجودی صندوق یافت نشد"
                Exit Try
            End If

            ' The variable name is shared with TR_Cash_1, but here the lookup uses key 4, so this
            ' holds a different account from the one in the receipt path.
            Dim AC_AccountTree_ID_recchi_ As Long = AC_AccountTree_ForOtherParts_.Get_AC_AccountTree_ID(4, GN_PersonID_)
            If AC_AccountTree_ID_recchi_ = -1 Then
                Err_.ErrDesc = "سر فصل مربوط به حسابهای پرداختنی شخص یا شرکت  یافت نشد"
                Exit Try
            End If

            Dim AC_AccountFloat_ID_ As Long = -1
            Dim AC_AccountFloat_Table As New GN_Person
            Dim AC_AccountFloat_DT As DataTable = AC_AccountFloat_Table.Select_By_RowID(GN_PersonID_)
            ' The floating account again comes from the person row and stays -1 when that row is
            ' absent.
            If AC_AccountFloat_DT.Rows.Count > 0 Then
                AC_AccountFloat_ID_ = GetNumericValue(AC_AccountFloat_DT.Rows(0).Item("AC_AccountFloat_ID"), -1)
            End If

            Dim AutoDoc_ As Enums.AC_Fix_AutoDoc = Nothing
            Dim RecPayH_DocNo_ As Long = -1
            Dim RecPayH_Type_ As Int32 = -1
            Dim RecPayH_PardakhtType_ As Int32 = -1
            If TR_RecPayH_Mode = True Then
                Dim RecPayH_Table As New TR_RecPayH
                Dim RecPayH_DT As DataTable = RecPayH_Table.Select_By_RowID(TR_RecPayH_ID_)
                If RecPayH_DT.Rows.Count > 0 Then
                    RecPayH_DocNo_ = GetNumericValue(RecPayH_DT.Rows(0).Item("DocNo"), -1)
                    RecPayH_Type_ = GetNumericValue(RecPayH_DT.Rows(0).Item("TR_Fix_RecPayType_ID"), -1)
                    RecPayH_PardakhtType_ = GetNumericValue(RecPayH_DT.Rows(0).Item("TR_Fix_RecPayHType_ID"), -1)
                End If

                ' Header mode picks the AutoDoc kind from the same two header types as the other
                ' functions, regardless of the cash direction handled here.
                Select Case RecPayH_Type_
                    Case 1
                        Dim rpDesc As String = "رسید دریافت شماره " & RecPayH_DocNo_.ToString & " "
                        AutoDoc_ = Enums.AC_Fix_AutoDoc._22_31__رسید_واریز_نقدی_به_بانک
                    Case 2
                        Dim rpDesc As String = "اعلامیه پرداخت شماره " & RecPayH_DocNo_.ToString & " "
                        AutoDoc_ = Enums.AC_Fix_AutoDoc._21_30__اعلامیه_واریز_نقدی_به_بانک
                End Select
            End If

            Dim AC_DocD_ As New AC_DocD(Transaction_, Connection_)
            Dim SortInDocH_ As Long = 0
            Dim PRI_ As Integer = 0
            If TR_RecPayH_Mode = False Then
                ' This fixed AutoDoc kind is used only when no receipt/payment header drives the
                ' call.
                AutoDoc_ = Enums.AC_Fix_AutoDoc.TR_Cash_426
            End If

            Dim RecordUniqueID As String = ""
            Dim TextLine_ As String = ""

            TextLine_ &= "پرداخت نقدی به شماره برگه " & DocNo.ToString & " "

            Dim FK_ID As Long = -1
            ' As in the other functions, the same flag decides both the foreign key and the
            ' AutoDoc source, which keeps them consistent with each other.
            If TR_RecPayH_Mode = True Then
                FK_ID = TR_RecPayH_ID_
            Else
                FK_ID = TR_Cash_ID_
            End If

            Select Case AutoDocMode_
                Case AutoDocMode.INSERT
                    RecordUniqueID = Functions.Get_UniqueIdentifier.ToString

                    ' حسابهای پرداختنی
                    SortInDocH_ = AC_DocD_.Get_New_SortInDocH(AC_DocH_ID_)
                    PRI_ += 1
                    ' The person line is written first with the amount in the first amount
                    ' argument. For example, with Tot = 250 the pair is person (250, 0) followed
                    ' by coffer (0, 250), the mirror of the receipt case.
                    If AC_DocD_.Insert_(AC_DocH_ID_, _
                                        AC_AccountTree_ID_recchi_, _
                                        AC_AccountFloat_ID_, _
                                        -1, _
                                        -1, _
                                        Enums.GN_Fix_Systems.Financial_Documents, _
                                        Tot, _
                                        0, _
                                        SortInDocH_, _
                                        AutoDoc_, _
                                        FK_ID, _
                                        PRI_, _
                                        TextLine_, _
                                        RecordUniqueID, _
                                        True) = False Then Exit Try

                    ' A new identifier is generated so that the coffer line is distinguishable
                    ' from the person line.
                    RecordUniqueID = Functions.Get_UniqueIdentifier.ToString

                    ' صندوق
                    SortInDocH_ = AC_DocD_.Get_New_SortInDocH(AC_DocH_ID_)
                    PRI_ += 1
                    ' The coffer line closes the pair with the amount in the second amount
                    ' argument and no floating account.
                    If AC_DocD_.Insert_(AC_DocH_ID_, _
                                        AC_AccountTree_ID_coffer_, _
                                        -1, _
                                        -1, _
                                        -1, _
                                        Enums.GN_Fix_Systems.Financial_Documents, _
                                        0, _
                                        Tot, _
                                        SortInDocH_, _
                                        AutoDoc_, _
                                        FK_ID, _
                                        PRI_, _
                                        TextLine_, _
                                        RecordUniqueID, _
                                        True) = False Then Exit Try

                Case AutoDocMode.UPDATE

            End Select

            ' This is reached only when neither insert returned False.
            Return True

        Catch ex As Exception
            ' The routine name recorded here lets the caller's error handling tell a cash-payment
            ' failure apart from the cash-receipt one.
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = "ERP_DatabaseLayer.Accounting.AC_AutoDoc.TR_Cash_2"
            End With
        End Try

    End Function

#End Region

#Region "TR_BankTransaction"

    ''' <summary>
    ''' Reads a TR_BankTransaction row and resolves a bank-account account (key 1) and a coffer
    ''' account (key 5). It writes the bank line with the amount in the first amount argument, and
    ''' the coffer line with the amount in the second. No person or floating account is involved, so
    ''' both lines pass -1 for it.
    ''' </summary>
    Public Function TR_BankTransaction_1(ByVal TR_BankTransaction_ID_ As Long, _
                                         ByVal AC_DocH_ID_ As Long, _
                                         ByVal AutoDocMode_ As AutoDocMode, _
                                         ByVal TR_RecPayH_Mode As Boolean, _
                                         ByVal TR_RecPayH_ID_ As Long) As Boolean

        TR_BankTransaction_1 = False

        Try
            Dim Tot As Decimal = 0
            Dim TR_BankAccountID_ As Long = -1
            Dim TR_CofferID_ As Long = -1
            Dim DocNo As Long = 0

            Dim tr_banktransactionTable As New TR_BankTransaction
            Dim tr_banktransactionDT As DataTable = tr_banktransactionTable.Select_By_RowID(TR_BankTransaction_ID_)
            ' The record supplies both the bank account and the coffer. The document number is
            ' used only in the line text.
            If tr_banktransactionDT.Rows.Count > 0 Then
                TR_BankAccountID_ = GetNumericValue(tr_banktransactionDT.Rows(0).Item("TR_BankAccount_ID"), -1)
                TR_CofferID_ = GetNumericValue(tr_banktransactionDT.Rows(0).Item("TR_Coffer_ID"), -1)
                DocNo = GetNumericValue(tr_banktransactionDT.Rows(0).Item("DocNo"), -1)
                Tot = GetNumericValue(tr_banktransactionDT.Rows(0).Item("Tot"), -1)
            Else
                Err_.ErrDesc = "برگه واریز به حساب بانکی یافت نشد"
                Exit Try
            End If

            Dim AC_AccountTree_ForOtherParts_ As New AC_AccountTree_ForOtherParts
            ' The coffer account is resolved first. If it is missing, the bank-account lookup is
            ' never attempted.
            Dim AC_AccountTree_ID_coffer_ As Long = AC_AccountTree_ForOtherParts_.Get_AC_AccountTree_ID(5, TR_CofferID_)
            If AC_AccountTree_ID_coffer_ = -1 Then
                Err_.ErrDesc = "سر فصل مربوط به موجودی صندوق یافت نشد"
                Exit Try
            End If

            ' Key 1 paired with the bank account ID gives the second account. A result of -1 stops
            ' the function with the matching message.
            Dim AC_AccountTree_ID_bankaccount_ As Long = AC_AccountTree_ForOtherParts_.Get_AC_AccountTree_ID(1, TR_BankAccountID_)
            If AC_AccountTree_ID_bankaccount_ = -1 Then
                Err_.ErrDesc = "سر فصل مربوط به موجودی حساب بانکی یافت نشد"
                Exit Try
            End If

            Dim AutoDoc_ As Enums.AC_Fix_AutoDoc = Nothing
            Dim RecPayH_DocNo_ As Long = -1
            Dim RecPayH_Type_ As Int32 = -1
            Dim RecPayH_PardakhtType_ As Int32 = -1
            ' There is no GN_Person lookup in this function, so the only optional read is the
            ' receipt/payment header, used to pick the AutoDoc kind.
            If TR_RecPayH_Mode = True Then
                Dim RecPayH_Table As New TR_RecPayH
                Dim RecPayH_DT As DataTable = RecPayH_Table.Select_By_RowID(TR_RecPayH_ID_)
                If RecPayH_DT.Rows.Count > 0 Then
                    RecPayH_DocNo_ = GetNumericValue(RecPayH_DT.Rows(0).Item("DocNo"), -1)
                    RecPayH_Type_ = GetNumericValue(RecPayH_DT.Rows(0).Item("TR_Fix_RecPayType_ID"), -1)
                    RecPayH_PardakhtType_ = GetNumericValue(RecPayH_DT.Rows(0).Item("TR_Fix_RecPayHType_ID"), -1)
                End If

                Select Case RecPayH_Type_
                    Case 1
                        Dim rpDesc As String = "رسید دریافت شماره " & RecPayH_DocNo_.ToString & " "
                        AutoDoc_ = Enums.AC_Fix_AutoDoc._22_31__رسید_واریز_نقدی_به_بانک
                    Case 2
                        Dim rpDesc As String = "اعلامیه پرداخت شماره " & RecPayH_DocNo_.ToString & " "
                        AutoDoc_ = Enums.AC_Fix_AutoDoc._21_30__اعلامیه_واریز_نقدی_به_بانک
                End Select
            End If

            Dim AC_DocD_ As New AC_DocD(Transaction_, Connection_)
            Dim SortInDocH_ As Long = 0
            Dim PRI_ As Integer = 0
            If TR_RecPayH_Mode = False Then
                ' This fixed AutoDoc kind applies only outside header mode.
                AutoDoc_ = Enums.AC_Fix_AutoDoc.TR_BankTransaction_427
            End If

            Dim RecordUniqueID As String = ""
            Dim TextLine_ As String = ""

            ' The description carries the bank transaction's own DocNo, not the header's document
            ' number.
            TextLine_ &= "واریز به حساب بانکی به شماره برگه " & DocNo.ToString & " "

            Dim FK_ID As Long = -1
            If TR_RecPayH_Mode = True Then
                FK_ID = TR_RecPayH_ID_
            Else
                ' Without a header, the lines link back to the bank transaction row.
                FK_ID = TR_BankTransaction_ID_
            End If

            Select Case AutoDocMode_
                Case AutoDocMode.INSERT
                    RecordUniqueID = Functions.Get_UniqueIdentifier.ToString

                    ' حساب بانکی
                    SortInDocH_ = AC_DocD_.Get_New_SortInDocH(AC_DocH_ID_)
                    PRI_ += 1
                    ' The bank line is written first. For example, with Tot = 5,000 it carries
                    ' (5,000, 0), and the coffer line that follows carries (0, 5,000).
                    If AC_DocD_.Insert_(AC_DocH_ID_, _
                                        AC_AccountTree_ID_bankaccount_, _
                                        -1, _
                                        -1, _
                                        -1, _
                                        Enums.GN_Fix_Systems.Financial_Documents, _
                                        Tot, _
                                        0, _
                                        SortInDocH_, _
                                        AutoDoc_, _
                                        FK_ID, _
                                        PRI_, _
                                        TextLine_, _
                                        RecordUniqueID, _
                                        True) = False Then Exit Try

                    RecordUniqueID = Functions.Get_UniqueIdentifier.ToString

                    ' صندوق
                    SortInDocH_ = AC_DocD_.Get_New_SortInDocH(AC_DocH_ID_)
                    PRI_ += 1
                    ' The coffer line has no floating account and takes the amount in the second
                    ' amount argument, which offsets the bank line.
                    If AC_DocD_.Insert_(AC_DocH_ID_, _
                                        AC_AccountTree_ID_coffer_, _
                                        -1, _
                                        -1, _
                                        -1, _
                                        Enums.GN_Fix_Systems.Financial_Documents, _
                                        0, _
                                        Tot, _
                                        SortInDocH_, _
                                        AutoDoc_, _
                                        FK_ID, _
                                        PRI_, _
                                        TextLine_, _
                                        RecordUniqueID, _
                                        True) = False Then Exit Try

                Case AutoDocMode.UPDATE

            End Select

            ' This is reached only when both lookups succeeded and every insert attempted returned
            ' True.
            Return True

        Catch ex As Exception
            ' As in the other functions, the exception itself is not rethrown. The caller detects
            ' the failure only through the False result and the Err_ fields.
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = "ERP_DatabaseLayer.Accounting.AC_AutoDoc.TR_BankTransaction_1"
            End With
        End Try

    End Function

#End Region

End Class
End Namespace
