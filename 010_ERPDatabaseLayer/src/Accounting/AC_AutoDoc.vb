' Builds automatic accounting document articles (AC_DocD rows) under an existing document header.
' It does this either by copying a stored template of articles or by deriving the articles from a
' treasury cheque record. The two cheque methods walk a fixed chain of lookups: cheque detail,
' cheque header, cheque-book page, cheque book, then bank account. Along the way they collect the
' amount, cheque type, serial and bank name, then resolve account headings through
' AC_AccountTree_ForOtherParts and write articles with the amount on opposite sides. All article
' writes go through objects built with the transaction and connection this instance holds, which
' the caller sets through the constructor or the properties before calling. Each method reports
' failure only through a False result, leaving details of caught exceptions or missing headings in
' Err_.
Imports System.Data.SqlClient
Imports ERP_Common
Imports ERP_Common.Enums
Imports WelmeviaLibrary.WelmeviaValidation
Imports ERP_DatabaseLayer.General
Imports ERP_DatabaseLayer.General.Functions
Imports ERP_DatabaseLayer.Treasury
Namespace Accounting
    ''' <summary>
    ''' کلاس اسناد خودکار
    ''' </summary>
    Partial Public Class AC_AutoDoc
        ''' <summary>
        ''' نام دقیق کلاس و متود مربوطه
        ''' </summary>
        Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Accounting.AC_AutoDoc."

#Region "properties"

        ''' <summary>
        ''' Exposes the transaction kept in Transaction_. Each method reads the field when it builds
        ''' its AC_DocD or AC_DocDForAutoDoc object, so a change here affects only calls made
        ''' afterwards.
        ''' </summary>
        Public Property Transaction() As SqlTransaction
            Set(ByVal _Transaction As SqlTransaction)
                Transaction_ = _Transaction
            End Set
            Get
                Return Transaction_
            End Get
        End Property
        ''' <summary>
        ''' Exposes the connection kept in Connection_, which is handed together with the
        ''' transaction to every article writer this class creates.
        ''' </summary>
        Public Property Connection() As SqlConnection
            Set(ByVal _Connection As SqlConnection)
                Connection_ = _Connection
            End Set
            Get
                Return Connection_
            End Get
        End Property

        ''' <summary>
        ''' Transaction and connection shared by all article writers created in this class; set by
        ''' the constructor and replaceable through the properties.
        ''' </summary>
        Private Transaction_ As SqlTransaction
        Private Connection_ As SqlConnection


#End Region

#Region "New"

        ''' <summary>
        ''' Create a new instance
        ''' </summary>
        Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
            ' Both values are stored as given, with no check for Nothing, and later passed
            ' unchanged to the objects that insert articles.
            Transaction_ = _Transaction
            Connection_ = _Connection
        End Sub


#End Region

         ''' <summary>
        ''' درج آرتیکل های اسناد خودکار در سند
        ''' </summary>
        Private Function AC_DocDForAutoDoc_1(ByVal AC_Fix_AutoDoc_ID_ As Enums.AC_Fix_AutoDoc, ByVal AutoDocID_ As Long, ByVal AC_DocH_ID_ As Long) As Boolean
        ' Copies the template articles stored for one auto-document type and ID into header
        ' AC_DocH_ID_. Output stays False until the loop completes, so an exception or a failed
        ' insert leaves it False. An empty template table writes nothing and returns True.
        Dim Output As Boolean = False
        Try

            '----------------------------------------------------
            Dim Obj_AC_DocDForAutoDoc As New AC_DocDForAutoDoc(Transaction_, Connection_)
            ' The third argument is passed as an empty string. The returned table supplies one row
            ' per article, with the column names read in the loop below.
            Dim DT_AutoDocArticles As DataTable = Obj_AC_DocDForAutoDoc.Select_AutoDoc_Articles(AC_Fix_AutoDoc_ID_, AutoDocID_, "")
            '----------------------------------------------------
            Dim Obj_AC_DocD As New AC_DocD(Transaction_, Connection_)
            Dim SortInDocH_ As Long = 0
            Dim UniqueID_ As String = ""
            '----------------------------------------------------
            For i As Integer = 0 To DT_AutoDocArticles.Rows.Count - 1
                ' A fresh unique identifier is generated for every row, so no two inserted
                ' articles share one.
                UniqueID_ = Functions.Get_UniqueIdentifier.ToString

                ' The sort position is fetched again on every pass, after the previous row's
                ' insert, so articles are placed in the order the template rows come back.
                SortInDocH_ = Obj_AC_DocD.Get_New_SortInDocH(AC_DocH_ID_)


                ' Missing ID columns fall back to -1, the same value the cheque methods pass for
                ' an unused float, expense center or project.
                Dim AC_AccountTree_ID_ As Long = _
                   GetNumericValue(DT_AutoDocArticles.Rows(i)("AC_AccountTree_ID"), -1)
                'Sarfasl
                Dim AC_AccountFloat_ID_ As Long = _
                    GetNumericValue(DT_AutoDocArticles.Rows(i)("AC_AccountFloat_ID"), -1)

                Dim AC_ExpenseCenter_ID_ As Long = _
                   GetNumericValue(DT_AutoDocArticles.Rows(i)("AC_ExpenseCenter_ID"), -1)
                Dim AC_Project_ID_ As Long = _
                   GetNumericValue(DT_AutoDocArticles.Rows(i)("AC_Project_ID"), -1)
                Dim GN_Fix_Systems_ID_ As Integer = _
                              GetNumericValue(DT_AutoDocArticles.Rows(i)("GN_Fix_Systems_ID"), -1)

                ' Amounts fall back to 0. For example, BedTot 250 with a null BesTot writes 250 in
                ' the Bed column and 0 in the Bes column.
                Dim BedTot_ As Decimal = _
                    GetNumericValue(DT_AutoDocArticles.Rows(i)("BedTot"), 0)
                Dim BesTot_ As Decimal = _
                    GetNumericValue(DT_AutoDocArticles.Rows(i)("BesTot"), 0)


                Dim AutoDoc_Recognition_ As Long = _
                    GetNumericValue(DT_AutoDocArticles.Rows(i)("AutoDoc_Recognition"), -1)
                Dim RowDesc_ As String = _
                  GetStringValue(DT_AutoDocArticles.Rows(i)("RowDesc"), "")
                '-----------------------------------------------------

                If Obj_AC_DocD.Insert_(AC_DocH_ID_, AC_AccountTree_ID_, _
                                       AC_AccountFloat_ID_, _
                                        AC_ExpenseCenter_ID_, _
                                        AC_Project_ID_, _
                                       GN_Fix_Systems_ID_, _
                                       BedTot_, BesTot_, SortInDocH_, AC_Fix_AutoDoc_ID_, _
                                       AutoDocID_, AutoDoc_Recognition_, RowDesc_, UniqueID_, _
                                       True) = False Then
                    ' Stops at the first failed insert with Output still False. Articles already
                    ' inserted for earlier rows are not removed by this method.
                    Exit Function
                End If

            Next i
            Output = True

            '======================

        Catch ex As Exception
            ' Details come from the VB Err object, which is filled when the exception is caught.
            ' The routine name is the class prefix joined to this method's name.
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "AC_DocDForAutoDoc_1"
            End With
        End Try

        Return Output
    End Function

        ''' <summary>
        ''' درج یا ویرایش اسناد خودکار مربوط به پاس کردن چک برای پرداخت در نرم افزار خزانة داری و حوالف بانکی
        ''' بعنوان مقدار اولیه، کلیه فیلد های ورودی تعریف شده اند 
        ''' </summary>
        Public Function TR_ChequePayD_0(ByVal TR_ChequePayD_ID_ As Long, _
                                         ByVal AC_DocH_ID_ As Long, ByVal AutoDocMode_ As AutoDocMode, _
                                          ByVal TR_RecPayH_Mode As Boolean, ByVal TR_RecPayH_ID_ As Long) As Boolean
            ' Writes two articles for paying one cheque (TR_ChequePayD_ID_) into header
            ' AC_DocH_ID_. When TR_RecPayH_Mode is True, the description and recognition come from
            ' the TR_RecPayH row TR_RecPayH_ID_ instead of from the cheque itself.
            Dim Output As Boolean = False
            Try
                '----------------------------------------
                Dim TR_ChequePayH_ID_ As Long = -1
                Dim Tot_ As Decimal = 0
                Dim IsTodayCheque As Boolean = False
                Dim GN_Person_ID_ As Long = -1
                Dim TR_Fix_ChequeType_ID As Integer = -1
                Dim TR_GuarantyType_ID_ As Long = -1
                Dim TR_GuarantyTypeObverse_ID_ As Long = -1
                ' Starts at 1 but is always overwritten from the detail row. There a null becomes
                ' -1, which matches neither pay-to branch below and leaves the first article's
                ' heading at -1.
                Dim TR_Fix_ChequePayToType_ID_ As Integer = 1
                Dim AC_AccountTree_ID_Receiver_ As Long = -1
                Dim AC_AccountFloat_ID_Receiver_ As Long = -1


                Dim TR_ChequePayD As New TR_ChequePayD
                Dim DT_TR_ChequePayD As DataTable

                ' First link of the lookup chain. If the detail row is missing, the method exits
                ' with False before anything is written, and the same holds for each of the next
                ' four lookups.
                DT_TR_ChequePayD = TR_ChequePayD.Select_By_RowID(TR_ChequePayD_ID_)

                If DT_TR_ChequePayD.Rows.Count > 0 Then

                    TR_ChequePayH_ID_ = GetNumericValue(DT_TR_ChequePayD.Rows(0).Item("TR_ChequePayH_ID"), -1)
                    ' A null Tot is read as -1, and that is the amount the articles below then
                    ' carry.
                    Tot_ = GetNumericValue(DT_TR_ChequePayD.Rows(0).Item("Tot"), -1)
                    TR_Fix_ChequeType_ID = GetNumericValue(DT_TR_ChequePayD.Rows(0).Item("TR_Fix_ChequeType_ID"), -1)
                    TR_GuarantyType_ID_ = GetNumericValue(DT_TR_ChequePayD.Rows(0).Item("TR_GuarantyType_ID"), -1)
                    TR_GuarantyTypeObverse_ID_ = GetNumericValue(DT_TR_ChequePayD.Rows(0).Item("TR_GuarantyTypeObverse_ID"), -1)
                    GN_Person_ID_ = GetNumericValue(DT_TR_ChequePayD.Rows(0).Item("GN_Person_ID"), -1)
                    TR_Fix_ChequePayToType_ID_ = GetNumericValue(DT_TR_ChequePayD.Rows(0).Item("TR_Fix_ChequePayToType_ID"), -1)
                    AC_AccountTree_ID_Receiver_ = GetNumericValue(DT_TR_ChequePayD.Rows(0).Item("AC_AccountTree_ID_Receiver"), -1)
                    AC_AccountFloat_ID_Receiver_ = GetNumericValue(DT_TR_ChequePayD.Rows(0).Item("AC_AccountFloat_ID_Receiver"), -1)

                Else
                    Exit Function
                End If

                Dim TR_ChequeBookPage_ID_ As Long = -1
                '================================
                Dim TR_ChequePayH As New TR_ChequePayH
                ' The cheque header supplies IsTodayCheque, which chooses the second article's
                ' bank heading, and the page ID for the next lookup.
                Dim DT_TR_ChequePayH As DataTable = TR_ChequePayH.Select_By_RowID(TR_ChequePayH_ID_)

                If DT_TR_ChequePayH.Rows.Count > 0 Then
                    IsTodayCheque = GetBooleanValue(DT_TR_ChequePayH.Rows(0).Item("IsTodayCheque"), False)
                    TR_ChequeBookPage_ID_ = GetNumericValue(DT_TR_ChequePayH.Rows(0).Item("TR_ChequeBookPage_ID"), -1)
                Else
                    Exit Function
                End If

                ' Tables are dropped once their values are copied out; only the scalar values are
                ' used later.
                DT_TR_ChequePayH = Nothing

                Dim Serial_ As String = ""
                Dim TR_ChequeBook_ID_ As Long = -1
                '====================================
                Dim TR_ChequeBookPage As New TR_ChequeBookPage
                ' The page gives the serial used in the description and the cheque book that leads
                ' to the bank account.
                Dim DT_TR_ChequeBookPage As DataTable = TR_ChequeBookPage.Select_By_RowID(TR_ChequeBookPage_ID_)

                If DT_TR_ChequeBookPage.Rows.Count > 0 Then
                    Serial_ = GetStringValue(DT_TR_ChequeBookPage.Rows(0).Item("Serial"), "")
                    TR_ChequeBook_ID_ = GetNumericValue(DT_TR_ChequeBookPage.Rows(0).Item("TR_ChequeBook_ID"), -1)
                Else
                    Exit Function
                End If

                DT_TR_ChequeBookPage = Nothing

                Dim TR_BankAccount_ID_ As Long = -1
                '======================================
                Dim TR_ChequeBook As New TR_ChequeBook
                Dim DT_TR_ChequeBook As DataTable = TR_ChequeBook.Select_By_RowID(TR_ChequeBook_ID_)

                If DT_TR_ChequeBook.Rows.Count > 0 Then
                    ' The bank account ID is the key for both bank heading lookups below.
                    TR_BankAccount_ID_ = GetNumericValue(DT_TR_ChequeBook.Rows(0).Item("TR_BankAccount_ID"), -1)
                Else
                    Exit Function
                End If

                DT_TR_ChequeBook = Nothing

                Dim RowName_ As String = ""
                '=========================================
                Dim TR_BankAccount As New TR_BankAccount
                Dim DT_TR_BankAccount As DataTable = TR_BankAccount.Select_By_RowID(TR_BankAccount_ID_)

                If DT_TR_BankAccount.Rows.Count > 0 Then
                    ' The bank account's RowName is appended to the description after the serial.
                    RowName_ = GetStringValue(DT_TR_BankAccount.Rows(0).Item("RowName"), "")
                Else
                    Exit Function
                End If
                DT_TR_BankAccount = Nothing
                '---------------------------
                Dim AC_AccountTree_ForOtherParts As New AC_AccountTree_ForOtherParts
                ' Headings are resolved from a numeric kind code and an entity ID, and a result of
                ' -1 counts as not found. Each check fails only for the cheques that use that
                ' heading. For example, the code-2 heading is required only for a type-1 cheque
                ' that is not a today cheque, which takes it as the second article's heading.
                Dim AC_AccountTree_ID_De As Long = AC_AccountTree_ForOtherParts.Get_AC_AccountTree_ID(2, TR_BankAccount_ID_)
                If AC_AccountTree_ID_De = -1 And TR_Fix_ChequeType_ID = 1 And IsTodayCheque = False Then
                    Err_.ErrDesc = "سر فصل مربوط به اسناد پرداختنی حساب بانکی یافت نشد"
                    Exit Function
                End If


                Dim AC_AccountTree_ID_Be As Long = AC_AccountTree_ForOtherParts.Get_AC_AccountTree_ID(1, TR_BankAccount_ID_)
                ' The code-1 heading is required only for a type-1 today cheque, which takes it as
                ' the second article's heading.
                If AC_AccountTree_ID_Be = -1 And TR_Fix_ChequeType_ID = 1 And IsTodayCheque = True Then
                    Err_.ErrDesc = "سر فصل مربوط به موجودی حساب بانکی یافت نشد"
                    Exit Function
                End If
                '--------------------------
                Dim AC_AccountTree_ID_Person_De As Long = AC_AccountTree_ForOtherParts.Get_AC_AccountTree_ID(4, GN_Person_ID_)
                ' The person heading (code 4) is required for type-1 cheques whose
                ' TR_Fix_ChequePayToType_ID_ is 1, where it becomes the first article's heading.
                If AC_AccountTree_ID_Person_De = -1 And TR_Fix_ChequeType_ID = 1 And TR_Fix_ChequePayToType_ID_ = 1 Then
                    Err_.ErrDesc = "سر فصل مربوط به حسابهای پرداختنی اشخاص یا شرکتها یافت نشد"
                    Exit Function
                End If
                '----------------------
                Dim AC_AccountTree_ID_Etez_Guaranty As Long = AC_AccountTree_ForOtherParts.Get_AC_AccountTree_ID(8, TR_GuarantyType_ID_)
                ' The guaranty headings (codes 8 and 9) are required for every type-2 cheque,
                ' whatever its pay-to type.
                If AC_AccountTree_ID_Etez_Guaranty = -1 And TR_Fix_ChequeType_ID = 2 Then
                    Err_.ErrDesc = "سر فصل مربوط به اسناد انتظامی نوع تضمین یافت نشد"
                    Exit Function
                End If
                '--------------------------------
                Dim AC_AccountTree_ID_Etez_GuarantyObverse As Long = AC_AccountTree_ForOtherParts.Get_AC_AccountTree_ID(9, TR_GuarantyTypeObverse_ID_)
                If AC_AccountTree_ID_Etez_GuarantyObverse = -1 And TR_Fix_ChequeType_ID = 2 Then
                    Err_.ErrDesc = "سر فصل مربوط به طرف حساب انتظامی نوع طرف تضمین یافت نشد"
                    Exit Function
                End If
                '===============================================
                Dim AC_AccountFloat_ID_ As Long = -1

                Dim GN_Person As New GN_Person
                ' The person's float goes on the first article. If the person row is missing, the
                ' float stays -1 and the method carries on rather than exiting as it does for the
                ' chain rows above.
                Dim DT_GN_Person As DataTable = GN_Person.Select_By_RowID(GN_Person_ID_)
                If DT_GN_Person.Rows.Count > 0 Then
                    AC_AccountFloat_ID_ = GetNumericValue(DT_GN_Person.Rows(0).Item("AC_AccountFloat_ID"), -1)
                End If
                ' Stays Nothing, the enum's zero value, in TR_RecPayH mode when the header's type
                ' is neither 1 nor 2. In that case the description also stays empty.
                Dim AutoDoc_Recognition_ As Enums.AC_Fix_AutoDoc = Nothing
                Dim TR_RecPayH_ID_new As Long = -1
                Dim TR_Fix_RecPayType_ID_ As Integer = -1
                Dim TR_Fix_ChequePayHType_ID_ As Integer = -1
                Dim AutoDoc_TextRow As String = ""
                Dim DT_TR_RecPayH As DataTable
                If TR_RecPayH_Mode = True Then

                    Dim TR_RecPayH As New TR_RecPayH

                    ' A missing header row leaves the type at -1, so neither case below matches
                    ' and no description or recognition is chosen.
                    DT_TR_RecPayH = TR_RecPayH.Select_By_RowID(TR_RecPayH_ID_)

                    If DT_TR_RecPayH.Rows.Count > 0 Then

                        ' DocNo, not the row ID, is what appears in the description text. The row
                        ' ID TR_RecPayH_ID_ becomes the recognition ID further down.
                        TR_RecPayH_ID_new = GetNumericValue(DT_TR_RecPayH.Rows(0).Item("DocNo"), -1)
                        TR_Fix_RecPayType_ID_ = GetNumericValue(DT_TR_RecPayH.Rows(0).Item("TR_Fix_RecPayType_ID"), -1)
                        TR_Fix_ChequePayHType_ID_ = GetNumericValue(DT_TR_RecPayH.Rows(0).Item("TR_Fix_RecPayHType_ID"), -1)
                    End If

                    ' Types 1 and 2 each choose a recognition value and a description prefix
                    ' followed by the document number and a trailing space.
                    Select Case TR_Fix_RecPayType_ID_

                        Case 1
                            AutoDoc_TextRow = "رسید دریافت شماره " + TR_RecPayH_ID_new.ToString + " "
                            AutoDoc_Recognition_ = Enums.AC_Fix_AutoDoc.DaryafteRasid

                        Case 2
                            AutoDoc_TextRow = "اعلامیه پرداخت شماره " + TR_RecPayH_ID_new.ToString + " "
                            AutoDoc_Recognition_ = Enums.AC_Fix_AutoDoc.PardakhteRasid

                    End Select

                End If

                '------------------------------------------------------
                Dim Obj_AC_DocD As New AC_DocD(Transaction_, Connection_)
                Dim SortInDocH_ As Long = 0
                Dim Row_ As Integer = 0
                '------------------------------------------------------
                If TR_RecPayH_Mode = False Then

                    ' Outside TR_RecPayH mode, the recognition is always PardakhteCheck.
                    AutoDoc_Recognition_ = Enums.AC_Fix_AutoDoc.PardakhteCheck

                End If
                '---------------------------------------------
                Dim UniqueID_ As String = ""
                Dim RowDesc_ As String = ""
                ' Description pieces are joined with trailing spaces. For example, a type-1 today
                ' cheque with serial 4512 on a bank account named Main yields the payment prefix,
                ' the today word, the number word, then 4512 and Main, each followed by a space. A
                ' type-2 cheque adds the guaranty word instead, and any other type gets neither
                ' word.
                If TR_RecPayH_Mode = True Then

                    RowDesc_ = AutoDoc_TextRow

                Else
                    RowDesc_ &= "پرداخت چک "
                    If IsTodayCheque = True And TR_Fix_ChequeType_ID = 1 Then
                        RowDesc_ &= "روز "
                    End If
                    If TR_Fix_ChequeType_ID = 2 Then
                        RowDesc_ &= "تضمینی "
                    End If

                    RowDesc_ &= "شماره " + Serial_.ToString + " "
                    RowDesc_ &= RowName_ + " "
                End If

                Dim RecognitionID_ As Long = -1

                ' The recognition ID ties the articles back to their source: the TR_RecPayH row in
                ' that mode, otherwise the cheque detail row.
                If TR_RecPayH_Mode = True Then
                    RecognitionID_ = TR_RecPayH_ID_ '(گنگ و مبهم) اصلاحیه برای مشخص شدن سند
                Else
                    RecognitionID_ = TR_ChequePayD_ID_
                End If

                Dim AC_AccountTree_ID_ As Long = -1
                Dim AC_AccountTree_ID_Second As Long = -1


                ' For type 1, the first heading is the person heading (pay-to 1) or the receiver's
                ' heading from the detail row (pay-to 2). The second is the code-2 heading for a
                ' later cheque or the code-1 heading for a today cheque. For type 2, the first is
                ' the code-9 heading or the receiver's, and the second is the code-8 heading. Any
                ' other cheque type leaves both at -1.
                Select Case TR_Fix_ChequeType_ID
                    Case 1 '-----------------------------chkRuzh
                        If TR_Fix_ChequePayToType_ID_ = 1 Then
                            AC_AccountTree_ID_ = AC_AccountTree_ID_Person_De 'مشخص کردن سرفصل سمت بد سند اول
                        ElseIf TR_Fix_ChequePayToType_ID_ = 2 Then
                            ' Pay-to type 2 replaces the person's float with the receiver's, so
                            ' the first article carries the receiver's float.
                            AC_AccountTree_ID_ = AC_AccountTree_ID_Receiver_
                            AC_AccountFloat_ID_ = AC_AccountFloat_ID_Receiver_
                        End If
                        If IsTodayCheque = False Then
                            AC_AccountTree_ID_Second = AC_AccountTree_ID_De
                        Else
                            AC_AccountTree_ID_Second = AC_AccountTree_ID_Be
                        End If
                    Case 2
                        If TR_Fix_ChequePayToType_ID_ = 1 Then
                            AC_AccountTree_ID_ = AC_AccountTree_ID_Etez_GuarantyObverse 'مشخص کردن سرفصل سمت بد سند اول
                        ElseIf TR_Fix_ChequePayToType_ID_ = 2 Then
                            AC_AccountTree_ID_ = AC_AccountTree_ID_Receiver_
                            AC_AccountFloat_ID_ = AC_AccountFloat_ID_Receiver_
                        End If
                        AC_AccountTree_ID_Second = AC_AccountTree_ID_Etez_Guaranty
                End Select

                ' Only INSERT writes rows. For UPDATE the Select does nothing and Output is still
                ' set to True below.
                Select Case AutoDocMode_

                    Case AC_AutoDoc.AutoDocMode.INSERT
                        '------SAnad Khodkar Pass Kardan Check
                        UniqueID_ = Functions.Get_UniqueIdentifier.ToString
                        ' Each article takes a new unique ID and a new sort position, and Row_
                        ' numbers the pair 1 and 2.
                        SortInDocH_ = Obj_AC_DocD.Get_New_SortInDocH(AC_DocH_ID_)
                        Row_ = Row_ + 1

                        ' First article: the chosen heading with the float, Tot_ in the Bed column
                        ' and 0 in Bes. For example, Tot_ 5,000,000 on a type-1 today cheque with
                        ' pay-to 1 puts 5,000,000 Bed on the person heading here and 5,000,000 Bes
                        ' on the code-1 bank heading next, so the pair's two columns are equal.
                        If Obj_AC_DocD.Insert_(AC_DocH_ID_, AC_AccountTree_ID_, _
                                               AC_AccountFloat_ID_, _
                                                -1, _
                                                -1, _
                                               Enums.GN_Fix_Systems.Treasury, _
                                               Tot_, 0, SortInDocH_, AutoDoc_Recognition_, _
                                               RecognitionID_, Row_, RowDesc_, UniqueID_, _
                                               True) = False Then
                            ' A failed insert exits with Output False. If the first article was
                            ' written and the second fails, this method does not remove the first.
                            Exit Function
                        End If
                        '-------------------------

                        UniqueID_ = Functions.Get_UniqueIdentifier.ToString
                        SortInDocH_ = Obj_AC_DocD.Get_New_SortInDocH(AC_DocH_ID_)
                        Row_ = Row_ + 1

                        ' Second article: no float, expense center or project, with the same
                        ' amount on the Bes side.
                        If Obj_AC_DocD.Insert_(AC_DocH_ID_, AC_AccountTree_ID_Second, _
                                               -1, _
                                                -1, _
                                                -1, _
                                               Enums.GN_Fix_Systems.Treasury, _
                                               0, Tot_, SortInDocH_, AutoDoc_Recognition_, _
                                                                   RecognitionID_, Row_, RowDesc_, UniqueID_, _
                                               True) = False Then
                            Exit Function
                        End If
                        '--------------------

                    Case AC_AutoDoc.AutoDocMode.UPDATE


                End Select
                Output = True
            Catch ex As Exception
                ' Exceptions are not rethrown; the caller sees only the False result and the
                ' details left in Err_.
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "TR_ChequePayH_1"
                End With
            End Try

            Return Output
        End Function
        ''' <summary>
        ''' درج سند خودکار سمت تنها چک مربوط به پاس کردن چک برای پرداخت
        ''' </summary>
        Public Function TR_ChequePayD_1(ByVal TR_ChequePayD_ID_ As Long, _
                                                ByVal AC_DocH_ID_ As Long, ByVal AutoDocMode_ As AutoDocMode) As Boolean
            ' Writes the articles for clearing one cheque into header AC_DocH_ID_. Every article
            ' uses PasKardanCheck as the recognition and the cheque detail ID as the recognition
            ' ID. The lookup chain matches TR_ChequePayD_0, but IsTodayCheque is not read here.
            Dim Output As Boolean = False
            Try
                '----------------------------------------
                Dim TR_ChequePayH_ID_ As Long = -1
                Dim Tot_ As Decimal = 0
                Dim TR_Fix_ChequeType_ID As Integer = -1
                Dim TR_GuarantyType_ID_ As Long = -1
                Dim TR_GuarantyTypeObverse_ID_ As Long = -1

                Dim GN_Person_ID_ As Long = -1
                Dim TR_Fix_ChequePayToType_ID_ As Integer = 1
                Dim AC_AccountTree_ID_Receiver_ As Long = -1
                Dim AC_AccountFloat_ID_Receiver_ As Long = -1

                Dim TR_ChequePayD As New TR_ChequePayD
                Dim DT_TR_ChequePayD As DataTable

                DT_TR_ChequePayD = TR_ChequePayD.Select_By_RowID(TR_ChequePayD_ID_)

                If DT_TR_ChequePayD.Rows.Count > 0 Then

                    TR_ChequePayH_ID_ = GetNumericValue(DT_TR_ChequePayD.Rows(0).Item("TR_ChequePayH_ID"), -1)
                    ' As in the payment method, a null Tot is read as -1 and written as the
                    ' amount.
                    Tot_ = GetNumericValue(DT_TR_ChequePayD.Rows(0).Item("Tot"), -1)
                    TR_Fix_ChequeType_ID = GetNumericValue(DT_TR_ChequePayD.Rows(0).Item("TR_Fix_ChequeType_ID"), -1)
                    TR_GuarantyType_ID_ = GetNumericValue(DT_TR_ChequePayD.Rows(0).Item("TR_GuarantyType_ID"), -1)
                    TR_GuarantyTypeObverse_ID_ = GetNumericValue(DT_TR_ChequePayD.Rows(0).Item("TR_GuarantyTypeObverse_ID"), -1)
                    GN_Person_ID_ = GetNumericValue(DT_TR_ChequePayD.Rows(0).Item("GN_Person_ID"), -1)
                    TR_Fix_ChequePayToType_ID_ = GetNumericValue(DT_TR_ChequePayD.Rows(0).Item("TR_Fix_ChequePayToType_ID"), -1)

                    AC_AccountTree_ID_Receiver_ = GetNumericValue(DT_TR_ChequePayD.Rows(0).Item("AC_AccountTree_ID_Receiver"), -1)
                    AC_AccountFloat_ID_Receiver_ = GetNumericValue(DT_TR_ChequePayD.Rows(0).Item("AC_AccountFloat_ID_Receiver"), -1)
                Else
                    Exit Function
                End If

                Dim TR_ChequeBookPage_ID_ As Long = -1
                '================================
                Dim TR_ChequePayH As New TR_ChequePayH
                ' Here the cheque header is needed only for the cheque-book page ID; any missing
                ' link in the chain exits with False before writing.
                Dim DT_TR_ChequePayH As DataTable = TR_ChequePayH.Select_By_RowID(TR_ChequePayH_ID_)

                If DT_TR_ChequePayH.Rows.Count > 0 Then
                    TR_ChequeBookPage_ID_ = GetNumericValue(DT_TR_ChequePayH.Rows(0).Item("TR_ChequeBookPage_ID"), -1)
                Else
                    Exit Function
                End If

                DT_TR_ChequePayH = Nothing

                Dim Serial_ As String = ""
                Dim TR_ChequeBook_ID_ As Long = -1
                '====================================
                Dim TR_ChequeBookPage As New TR_ChequeBookPage
                Dim DT_TR_ChequeBookPage As DataTable = TR_ChequeBookPage.Select_By_RowID(TR_ChequeBookPage_ID_)

                If DT_TR_ChequeBookPage.Rows.Count > 0 Then
                    Serial_ = GetStringValue(DT_TR_ChequeBookPage.Rows(0).Item("Serial"), "")
                    TR_ChequeBook_ID_ = GetNumericValue(DT_TR_ChequeBookPage.Rows(0).Item("TR_ChequeBook_ID"), -1)
                Else
                    Exit Function
                End If

                DT_TR_ChequeBookPage = Nothing

                Dim TR_BankAccount_ID_ As Long = -1
                '======================================
                Dim TR_ChequeBook As New TR_ChequeBook
                Dim DT_TR_ChequeBook As DataTable = TR_ChequeBook.Select_By_RowID(TR_ChequeBook_ID_)

                If DT_TR_ChequeBook.Rows.Count > 0 Then
                    TR_BankAccount_ID_ = GetNumericValue(DT_TR_ChequeBook.Rows(0).Item("TR_BankAccount_ID"), -1)
                Else
                    Exit Function
                End If

                DT_TR_ChequeBook = Nothing

                Dim RowName_ As String = ""
                '=========================================
                Dim TR_BankAccount As New TR_BankAccount
                Dim DT_TR_BankAccount As DataTable = TR_BankAccount.Select_By_RowID(TR_BankAccount_ID_)

                If DT_TR_BankAccount.Rows.Count > 0 Then
                    RowName_ = GetStringValue(DT_TR_BankAccount.Rows(0).Item("RowName"), "")
                Else
                    Exit Function
                End If
                DT_TR_BankAccount = Nothing
                '---------------------------
                Dim AC_AccountTree_ForOtherParts As New AC_AccountTree_ForOtherParts
                ' Unlike the payment method, both bank headings (codes 2 and 1) are required for
                ' every cheque, because the final two articles always use them.
                Dim AC_AccountTree_ID_De As Long = AC_AccountTree_ForOtherParts.Get_AC_AccountTree_ID(2, TR_BankAccount_ID_)
                If AC_AccountTree_ID_De = -1 Then
                    Err_.ErrDesc = "سر فصل مربوط به اسناد پرداختنی حساب بانکی یافت نشد"
                    Exit Function
                End If


                Dim AC_AccountTree_ID_Be As Long = AC_AccountTree_ForOtherParts.Get_AC_AccountTree_ID(1, TR_BankAccount_ID_)
                If AC_AccountTree_ID_Be = -1 Then
                    Err_.ErrDesc = "سر فصل مربوط به موجودی حساب بانکی یافت نشد"
                    Exit Function
                End If
                '--------------------------
                Dim AC_AccountTree_ID_Person_De As Long = AC_AccountTree_ForOtherParts.Get_AC_AccountTree_ID(4, GN_Person_ID_)
                ' The person heading is required only for type-2 cheques with pay-to type 1, the
                ' one case that uses it, as the third guaranty article's heading.
                If AC_AccountTree_ID_Person_De = -1 And TR_Fix_ChequeType_ID = 2 And TR_Fix_ChequePayToType_ID_ = 1 Then
                    Err_.ErrDesc = "سر فصل مربوط به حسابهای پرداختنی اشخاص یا شرکتها یافت نشد"
                    Exit Function
                End If
                '----------------------
                Dim AC_AccountTree_ID_Etez_Guaranty As Long = AC_AccountTree_ForOtherParts.Get_AC_AccountTree_ID(8, TR_GuarantyType_ID_)
                ' The guaranty headings are checked only for type-2 cheques. Those cheques use the
                ' code-8 heading for their first article and, with pay-to type 1, the code-9
                ' heading for their second.
                If AC_AccountTree_ID_Etez_Guaranty = -1 And TR_Fix_ChequeType_ID = 2 Then
                    Err_.ErrDesc = "سر فصل مربوط به اسناد انتظامی نوع تضمین یافت نشد"
                    Exit Function
                End If
                '--------------------------------
                Dim AC_AccountTree_ID_Etez_GuarantyObverse As Long = AC_AccountTree_ForOtherParts.Get_AC_AccountTree_ID(9, TR_GuarantyTypeObverse_ID_)
                If AC_AccountTree_ID_Etez_GuarantyObverse = -1 And TR_Fix_ChequeType_ID = 2 Then
                    Err_.ErrDesc = "سر فصل مربوط به طرف حساب انتظامی نوع طرف تضمین یافت نشد"
                    Exit Function
                End If
                '===============================================
                Dim AC_AccountFloat_ID_ As Long = -1

                Dim GN_Person As New GN_Person
                Dim DT_GN_Person As DataTable = GN_Person.Select_By_RowID(GN_Person_ID_)
                If DT_GN_Person.Rows.Count > 0 Then
                    ' This float is used on the second and third type-2 articles. The final two
                    ' articles carry no float.
                    AC_AccountFloat_ID_ = GetNumericValue(DT_GN_Person.Rows(0).Item("AC_AccountFloat_ID"), -1)
                End If

                '------------------------------------------------------

                Dim Obj_AC_DocD As New AC_DocD(Transaction_, Connection_)
                Dim SortInDocH_ As Long = 0
                Dim Row_ As Integer = 0
                ' Set once. Every article in this method carries PasKardanCheck, whether it comes
                ' through this variable or is named directly.
                Dim AutoDoc_Recognition_ As Enums.AC_Fix_AutoDoc = Enums.AC_Fix_AutoDoc.PasKardanCheck
                '------------------------------------------------------
                Dim UniqueID_ As String = ""
                Dim RowDesc_ As String = ""
                ' For example, a type-2 cheque with serial 4512 gives the clearing prefix, the
                ' guaranty word, the number word, 4512 and the bank name, each followed by a
                ' space.
                RowDesc_ &= "پاس کردن چک "
                If TR_Fix_ChequeType_ID = 2 Then
                    RowDesc_ &= "تضمینی "
                End If
                RowDesc_ &= "شماره " + Serial_.ToString + " "
                RowDesc_ &= RowName_ + " "

                Select Case AutoDocMode_

                    Case AC_AutoDoc.AutoDocMode.INSERT

                        ' Type-2 cheques get four extra articles ahead of the common pair. With
                        ' Tot_ 1,000 the six rows are: code-8 heading Bed 1,000; Second_De Bes
                        ' 1,000; Second_Be Bed 1,000; code-2 heading Bes 1,000; code-2 heading Bed
                        ' 1,000; and code-1 heading Bes 1,000. That gives Bed and Bes totals of
                        ' 3,000 each.
                        If TR_Fix_ChequeType_ID = 2 Then '------SAnad Khodkar Pass Kardan Check Etezi
                            Dim AC_AccountTree_ID_Second_De As Long = -1
                            ' For pay-to type 1, Second_De is the code-9 heading and Second_Be is
                            ' the person heading. For pay-to type 2, both are the receiver's
                            ' heading with the receiver's float. Any other pay-to type leaves both
                            ' at -1.
                            If TR_Fix_ChequePayToType_ID_ = 1 Then
                                AC_AccountTree_ID_Second_De = AC_AccountTree_ID_Etez_GuarantyObverse
                            ElseIf TR_Fix_ChequePayToType_ID_ = 2 Then
                                AC_AccountTree_ID_Second_De = AC_AccountTree_ID_Receiver_
                                AC_AccountFloat_ID_ = AC_AccountFloat_ID_Receiver_
                            End If

                            Dim AC_AccountTree_ID_Second_Be As Long = -1
                            If TR_Fix_ChequePayToType_ID_ = 1 Then
                                AC_AccountTree_ID_Second_Be = AC_AccountTree_ID_Person_De
                            ElseIf TR_Fix_ChequePayToType_ID_ = 2 Then
                                AC_AccountTree_ID_Second_Be = AC_AccountTree_ID_Receiver_
                                AC_AccountFloat_ID_ = AC_AccountFloat_ID_Receiver_
                            End If

                            UniqueID_ = Functions.Get_UniqueIdentifier.ToString
                            ' Row_ keeps counting across both blocks, so a type-2 cheque numbers
                            ' its articles 1 to 6 and any other type numbers them 1 to 2.
                            SortInDocH_ = Obj_AC_DocD.Get_New_SortInDocH(AC_DocH_ID_)
                            Row_ = Row_ + 1

                            If Obj_AC_DocD.Insert_(AC_DocH_ID_, AC_AccountTree_ID_Etez_Guaranty, _
                                                   -1, _
                                                    -1, _
                                                    -1, _
                                                   Enums.GN_Fix_Systems.Treasury, _
                                                   Tot_, 0, SortInDocH_, Enums.AC_Fix_AutoDoc.PasKardanCheck, _
                                                   TR_ChequePayD_ID_, Row_, RowDesc_, UniqueID_, _
                                                   True) = False Then
                                Exit Function
                            End If
                            '-------------------------

                            UniqueID_ = Functions.Get_UniqueIdentifier.ToString
                            SortInDocH_ = Obj_AC_DocD.Get_New_SortInDocH(AC_DocH_ID_)
                            Row_ = Row_ + 1

                            ' The same float goes on both middle articles, so with pay-to type 1
                            ' the person's float sits on the code-9 heading as well as on the
                            ' person heading.
                            If Obj_AC_DocD.Insert_(AC_DocH_ID_, AC_AccountTree_ID_Second_De, _
                                                   AC_AccountFloat_ID_, _
                                                    -1, _
                                                    -1, _
                                                   Enums.GN_Fix_Systems.Treasury, _
                                                   0, Tot_, SortInDocH_, Enums.AC_Fix_AutoDoc.PasKardanCheck, _
                                                TR_ChequePayD_ID_, Row_, RowDesc_, UniqueID_, _
                                                   True) = False Then
                                Exit Function
                            End If
                            '--------------------------------------

                            UniqueID_ = Functions.Get_UniqueIdentifier.ToString
                            SortInDocH_ = Obj_AC_DocD.Get_New_SortInDocH(AC_DocH_ID_)
                            Row_ = Row_ + 1

                            If Obj_AC_DocD.Insert_(AC_DocH_ID_, AC_AccountTree_ID_Second_Be, _
                                                   AC_AccountFloat_ID_, _
                                                    -1, _
                                                    -1, _
                                                   Enums.GN_Fix_Systems.Treasury, _
                                                   Tot_, 0, SortInDocH_, Enums.AC_Fix_AutoDoc.PasKardanCheck, _
                                                  TR_ChequePayD_ID_, Row_, RowDesc_, UniqueID_, _
                                                   True) = False Then
                                Exit Function
                            End If
                            '-----------------------------------
                            UniqueID_ = Functions.Get_UniqueIdentifier.ToString
                            SortInDocH_ = Obj_AC_DocD.Get_New_SortInDocH(AC_DocH_ID_)
                            Row_ = Row_ + 1

                            ' The fourth article puts the amount on the Bes side of the code-2
                            ' heading, and the common pair below then puts it on that heading's
                            ' Bed side.
                            If Obj_AC_DocD.Insert_(AC_DocH_ID_, AC_AccountTree_ID_De, _
                                                   -1, _
                                                    -1, _
                                                    -1, _
                                                   Enums.GN_Fix_Systems.Treasury, _
                                                      0, Tot_, SortInDocH_, Enums.AC_Fix_AutoDoc.PasKardanCheck, _
                                                   TR_ChequePayD_ID_, Row_, RowDesc_, UniqueID_, _
                                                   True) = False Then
                                Exit Function
                            End If
                        End If

                        '------Pass kardan Check Ruzh ya Others

                        UniqueID_ = Functions.Get_UniqueIdentifier.ToString
                        ' Common pair for every cheque type: Tot_ goes Bed on the code-2 heading
                        ' and Bes on the code-1 heading. For example, Tot_ 1,000 on a type-1
                        ' cheque writes just these two rows.
                        SortInDocH_ = Obj_AC_DocD.Get_New_SortInDocH(AC_DocH_ID_)
                        Row_ = Row_ + 1

                        If Obj_AC_DocD.Insert_(AC_DocH_ID_, AC_AccountTree_ID_De, _
                                               -1, _
                                                -1, _
                                                -1, _
                                               Enums.GN_Fix_Systems.Treasury, _
                                               Tot_, 0, SortInDocH_, AutoDoc_Recognition_, _
                                               TR_ChequePayD_ID_, Row_, RowDesc_, UniqueID_, _
                                               True) = False Then
                            Exit Function
                        End If
                        '----------------------------------

                        UniqueID_ = Functions.Get_UniqueIdentifier.ToString
                        SortInDocH_ = Obj_AC_DocD.Get_New_SortInDocH(AC_DocH_ID_)
                        Row_ = Row_ + 1

                        If Obj_AC_DocD.Insert_(AC_DocH_ID_, AC_AccountTree_ID_Be, _
                                               -1, _
                                                -1, _
                                                -1, _
                                               Enums.GN_Fix_Systems.Treasury, _
                                                  0, Tot_, SortInDocH_, AutoDoc_Recognition_, _
                                               TR_ChequePayD_ID_, Row_, RowDesc_, UniqueID_, _
                                               True) = False Then
                            Exit Function
                        End If
                    ' UPDATE writes no rows, and the method still returns True.
                    Case AC_AutoDoc.AutoDocMode.UPDATE


                End Select

                Output = True
            Catch ex As Exception
                ' A failed insert and an exception both leave Output False; articles inserted
                ' before the failure are not removed by this method.
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "TR_ChequePayD_1"
                End With
            End Try

            Return Output
        End Function
     End Class
End Namespace
