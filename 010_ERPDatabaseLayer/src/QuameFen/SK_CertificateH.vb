Imports ERP_Common
Imports ERP_Common.Enums
Imports ERP_Common.PublicVariables
Imports WelmeviaLibrary

Namespace QuameFen
Public Class SK_CertificateH
    ''' <summary>
    ''' Prefix for Err_.ErrRutine. Each catch block appends its own method name, so a failure in
    ''' Update_ is recorded as "ERP_DatabaseLayer.QuameFen.SK_CertificateH.Update_".
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.QuameFen.SK_CertificateH."
    ''' <summary>
    ''' Table name handed to every SQL_Builder call. The hand-written queries below spell
    ''' SK_CertificateH out literally, so a rename has to touch both places.
    ''' </summary>
    Public Const TableName_ As String = "SK_CertificateH"

    Public Const RowID As String = "RowID"
    '======================
    Public Const GN_Company_ID As String = "GN_Company_ID"
    ''' <summary>
    ''' Link to the receipt detail row the certificate belongs to. All joins to SK_ReceiptD, and
    ''' through it to SK_ReceiptH, hang off this column, and IsUnique_SK_ReceiptD_ID checks that no
    ''' other certificate of the company points at the same detail row.
    ''' </summary>
    Public Const SK_ReceiptD_ID As String = "SK_ReceiptD_ID"
    ''' <summary>
    ''' The certificate's own person link. Select_All's person filter and
    ''' Get_GN_Person_GN_Fix_PersonType_ID read the receipt header's person column instead, not this
    ''' one.
    ''' </summary>
    Public Const GN_Person_GN_Fix_PersonType_ID As String = "GN_Person_GN_Fix_PersonType_ID"
    Public Const CertificateNo As String = "CertificateNo"
    Public Const WorkNo As String = "WorkNo"
    ''' <summary>
    ''' Each date is stored twice: the F-date string the caller gives and a second column that
    ''' Insert_, Update_ and Update_CalibrationFDate compute from it with MiladiDate_YYYY_MM_DD.
    ''' Through this class the two columns of a pair cannot be set independently.
    ''' </summary>
    Public Const IssueFDate As String = "IssueFDate"
    Public Const IssueDate As String = "IssueDate"
    Public Const CalibrationFDate As String = "CalibrationFDate"
    Public Const CalibrationDate As String = "CalibrationDate"
    Public Const DueFDate As String = "DueFDate"
    Public Const DueDate As String = "DueDate"
    Public Const Traceability As String = "Traceability"
    Public Const AmbientConditionTemperature As String = "AmbientConditionTemperature"
    Public Const AmbientConditionHumidity As String = "AmbientConditionHumidity"
    Public Const AmbientConditionDesc As String = "AmbientConditionDesc"
    Public Const Method As String = "Method"
    Public Const Reference As String = "Reference"
    Public Const AccomplishedBy As String = "AccomplishedBy"
    Public Const ApprovedBy As String = "ApprovedBy"

    Public Const DocLanguage As String = "DocLanguage" ' زبان داکیومنت
    ''' <summary>
    ''' Written by Insert_ and Update_ only. Select_All narrows on it through IsFinish_Filter.
    ''' </summary>
    Public Const IsFinish As String = "IsFinish" ' آیا کار جاری بسته شده است
    Public Const ReportPageCounts As String = "ReportPageCounts" ' برای نمایش اطلاعاتی که آخر گواهی کالیبراسیون وجود دارد
    Public Const DueDateDesc As String = "DueDateDesc" ' برای نمایش اطلاعاتی که آخر گواهی کالیبراسیون وجود دارد
    Public Const RangeValue As String = "RangeValue" ' سنجه
    Public Const Resolution As String = "Resolution" ' دقت تحت سنجه
    Public Const Location As String = "Location" ' محل کالیبراسیون دستگاه
    ''' <summary>
    ''' Written only by Update_IsHasExcel. A NULL here is read as false both in Select_All's column
    ''' list and in its IsHasExcel_ filter.
    ''' </summary>
    Public Const IsHasExcel As String = "IsHasExcel" ' آیا این سند اکسل هم پیوست دارد
    Public Const SK_Quantity_ID As String = "SK_Quantity_ID" ' کمیت
    Public Const IsWaitingForCustomerFeedback As String = "IsWaitingForCustomerFeedback" ' در انتظار پاسخ مشتری
    Public Const WaitingForCustomerFeedbackDesc1 As String = "WaitingForCustomerFeedbackDesc1" ' توضیحات در انتظار پاسخ مشتری
    Public Const WaitingForCustomerFeedbackDesc2 As String = "WaitingForCustomerFeedbackDesc2" ' توضیحات در انتظار پاسخ مشتری
    Public Const WaitingForIndex As String = "WaitingForIndex" ' شرح در انتظار چیست

    ''' <summary>
    ''' Columns from here down to Emp are written only by Update_Transfer_Data, together with
    ''' IsTransfered. Insert_ and Update_ never touch them, and Get_RowID_By_SaaId searches on
    ''' SaaId.
    ''' </summary>
    Public Const TypTit As String = "TypTit" ' عنوان نوع تجهیز
    Public Const TypInit As String = "TypInit" ' حروف اختصاری نوع تجهیز
    Public Const SaaId As String = "SaaId" ' کد شناسه تجهیز
    Public Const Seri As String = "Seri" ' کد ردیف تجیز
    Public Const DateOfRel As String = "DateOfRel" ' تاریخ عرضه
    Public Const SerialNum As String = "SerialNum" ' شماره سری
    Public Const AppDate As String = "AppDate" ' تاریخ کاربری
    Public Const CalibDate As String = "CalibDate" ' تاریخ کالیبراسیون
    Public Const Expire_Date As String = "Expire_Date" ' تاریخ انقضاء
    Public Const Calibrator As String = "Calibrator" ' کد کالیبراتور
    Public Const LabMngr As String = "LabMngr" ' مسئول آزمایشگاه
    Public Const Info As String = "Info" ' توضیحات
    Public Const Emp As String = "Emp" ' کارشناس
    '======================
    Public Const IsActive As String = "IsActive"
    Public Const RowDesc As String = "RowDesc"
    '======================
    Public Const InsertedBy As String = "InsertedBy"
    Public Const UpdatedBy As String = "UpdatedBy"
    '======================
    Public Const FDateInsert As String = "FDateInsert"
    Public Const FDateUpdate As String = "FDateUpdate"
    Public Const FTimeInsert As String = "FTimeInsert"
    Public Const FTimeUpdate As String = "FTimeUpdate"
    '======================
    Public Const InsertServerDateTime As String = "InsertServerDateTime"
    Public Const UpdateServerDateTime As String = "UpdateServerDateTime"
    ''' <summary>
    ''' Raised by one from the row's stored value on each Update_ call, for example 4 becomes 5.
    ''' Update_Transfer_Data and the single-purpose update methods leave it unchanged.
    ''' </summary>
    Public Const RowUpdateVersion As String = "RowUpdateVersion"
    ''' <summary>
    ''' Supplied by the caller to Insert_ and never changed by any update method here.
    ''' </summary>
    Public Const UniqueIdentifierValue As String = "UniqueIdentifierValue"
    '======================
    Public Const IsTransfered As String = "IsTransfered" ' آیا انتقال به ارپ انجام شده است
    '======================

    Private Transaction_ As SqlClient.SqlTransaction
    ''' <summary>
    ''' Used only by the write methods: Insert_, the Update_ family and Delete_. Every Select, Get,
    ''' IsUnique and Can method opens its own connection from CnString instead.
    ''' </summary>
    Private Connection_ As SqlClient.SqlConnection

    ''' <summary>
    ''' Read at call time by each write method, so the connection and transaction can be swapped
    ''' between calls. The class never opens, commits or closes what is stored here.
    ''' </summary>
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
    ''' Binds the instance to a caller-owned connection and transaction. Writes made through this
    ''' instance become permanent only when the caller commits that transaction.
    ''' </summary>
    Public Sub New(ByVal _Transaction As SqlClient.SqlTransaction, ByVal _Connection As SqlClient.SqlConnection)
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub
    ''' <summary>
    ''' Leaves Connection and Transaction as Nothing. That is enough for the read methods, which
    ''' open their own connections, but both properties have to be set before any write method is
    ''' used.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Filter for Select_All on IsFinish. The first member adds no condition, the second keeps rows
    ''' with IsFinish false, and the third keeps rows with IsFinish true.
    ''' </summary>
    Public Enum IsFinish_Filter
        نمایش_همه
        در_حال_انجام
        پایان_کار
    End Enum

    ''' <summary>
    ''' Inserts one certificate row through the instance connection and transaction. Returns True
    ''' once the statement has run without an exception; any error is recorded in Err_ and reported
    ''' as False, never thrown, so callers must check the result.
    ''' </summary>
    Public Function Insert_(ByVal SK_ReceiptD_ID_ As Long _
                            , ByVal GN_Person_GN_Fix_PersonType_ID_ As Object _
                            , ByVal CertificateNo_ As String _
                            , ByVal WorkNo_ As String _
                            , ByVal IssueFDate_ As String _
                            , ByVal CalibrationFDate_ As String _
                            , ByVal DueFDate_ As String _
                            , ByVal Traceability_ As String _
                            , ByVal AmbientConditionTemperature_ As String _
                            , ByVal AmbientConditionHumidity_ As String _
                            , ByVal AmbientConditionDesc_ As String _
                            , ByVal Method_ As String _
                            , ByVal Reference_ As String _
                            , ByVal AccomplishedBy_ As Object _
                            , ByVal ApprovedBy_ As Object _
                            , ByVal DocLanguage_ As String _
                            , ByVal IsFinish_ As Boolean _
                            , ByVal ReportPageCounts_ As Integer _
                            , ByVal DueDateDesc_ As String _
                            , ByVal RangeValue_ As String _
                            , ByVal Resolution_ As String _
                            , ByVal Location_ As String _
                            , ByVal SK_Quantity_ID_ As Object _
                            , ByVal RowDesc_ As String _
                            , ByVal UniqueIdentifierValue_ As String _
                            ) As Boolean
        Dim MustReturn As Boolean = False
        ' Cmd is replaced below by the builder's command. The Finally block disposes whatever Cmd
        ' refers to when control leaves the Try.
        Dim Cmd As New SqlClient.SqlCommand

        Try

            ' -1 is the caller's way of saying "no value" for these four Object parameters. Each
            ' is swapped for DBNull.Value so the column is stored as NULL rather than -1.
            If AccomplishedBy_ = -1 Then
                AccomplishedBy_ = DBNull.Value
            End If
            If ApprovedBy_ = -1 Then
                ApprovedBy_ = DBNull.Value
            End If
            If GN_Person_GN_Fix_PersonType_ID_ = -1 Then
                GN_Person_GN_Fix_PersonType_ID_ = DBNull.Value
            End If
            If SK_Quantity_ID_ = -1 Then
                SK_Quantity_ID_ = DBNull.Value
            End If

            ' Callers supply only the F-date strings. The matching date columns are derived here,
            ' so both columns of a pair always come from the same input.
            Dim IssueDate_ = ERP_Common.Common.Common.MiladiDate_YYYY_MM_DD(IssueFDate_)
            Dim CalibrationDate_ = ERP_Common.Common.Common.MiladiDate_YYYY_MM_DD(CalibrationFDate_)
            Dim DueDate_ = ERP_Common.Common.Common.MiladiDate_YYYY_MM_DD(DueFDate_)

            ' Company and inserting user come from the global session objects, not from
            ' parameters, so an insert always belongs to the current company and user.
            Dim GN_Company_ID_ As Integer = CInt(CurrentCompanyInfo_.RowID)
            Dim InsertedBy_ As Integer = CInt(CurrentUserInfo_.RowID)
            Dim FDateInsert_ = FarsiDate.strFarsiDate
            Dim FTimeInsert_ = WelmeviaLibrary.Common.Common.MyFormatTime()
            ' New rows always start as not transferred. Only Update_Transfer_Data later writes
            ' this flag.
            Dim IsTransfered_ As Boolean = False

            ' The builder pairs the two arrays by position: name i receives value i. Both arrays
            ' hold 33 entries. A new column needs its name and its value at the same index, or
            ' every later value lands in the wrong column.
            Cmd = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Insert_Command(TableName_, _
            New Object() {GN_Company_ID, SK_ReceiptD_ID, CertificateNo, WorkNo, IssueFDate, IssueDate, CalibrationFDate, CalibrationDate, DueFDate, DueDate _
            , Traceability, AmbientConditionTemperature, AmbientConditionHumidity, AmbientConditionDesc, Method, Reference, AccomplishedBy, ApprovedBy _
            , DocLanguage, GN_Person_GN_Fix_PersonType_ID, IsFinish, ReportPageCounts, DueDateDesc, RangeValue, Resolution, Location _
            , SK_Quantity_ID _
            , RowDesc, InsertedBy, FDateInsert, FTimeInsert, UniqueIdentifierValue _
            , IsTransfered _
            }, _
            New Object() { _
            GN_Company_ID_, SK_ReceiptD_ID_, CertificateNo_, WorkNo_, IssueFDate_, IssueDate_, CalibrationFDate_, CalibrationDate_, DueFDate_, DueDate_ _
            , Traceability_, AmbientConditionTemperature_, AmbientConditionHumidity_, AmbientConditionDesc_, Method_, Reference_, AccomplishedBy_, ApprovedBy_ _
            , DocLanguage_, GN_Person_GN_Fix_PersonType_ID_, IsFinish_, ReportPageCounts_, DueDateDesc_, RangeValue_, Resolution_, Location_ _
            , SK_Quantity_ID_ _
            , RowDesc_, InsertedBy_, FDateInsert_, FTimeInsert_, UniqueIdentifierValue_ _
            , IsTransfered_ _
            })
            ' The command is bound to the caller's connection and transaction here, so the INSERT
            ' takes part in that transaction.
            Cmd.Connection = Connection_
            Cmd.Transaction = Transaction_
            Cmd.ExecuteNonQuery()

            ' Success is not tied to the affected-row count. Reaching this line only means the
            ' INSERT ran without an exception.
            MustReturn = True

        Catch SQLExp As SqlClient.SqlException
            ' SQL errors keep the provider message and record VB's Err.Number and the exception's
            ' ErrorCode joined by a slash.
            Err_.ErrDesc = SQLExp.Message
            Err_.ErrNumber = Err.Number & "/" & SQLExp.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Insert_"
        Catch Exp As Exception
            ' Other exceptions are recorded through the VB Err object, which Try/Catch fills from
            ' the caught exception.
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Insert_"
        Finally
            ' The command is disposed on both success and failure. The connection stays open
            ' because it belongs to the caller.
            Cmd.Dispose()
        End Try

        Return MustReturn
    End Function
    ''' <summary>
    ''' Overwrites the editable columns of the row with RowID_ and stamps the update audit columns.
    ''' Returns True only when at least one row changed, so a RowID that no longer exists gives
    ''' False while Err_ is left untouched.
    ''' </summary>
    Public Function Update_(ByVal RowID_ As Long _
                            , ByVal SK_ReceiptD_ID_ As Long _
                            , ByVal GN_Person_GN_Fix_PersonType_ID_ As Object _
                            , ByVal CertificateNo_ As String _
                            , ByVal WorkNo_ As String _
                            , ByVal IssueFDate_ As String _
                            , ByVal CalibrationFDate_ As String _
                            , ByVal DueFDate_ As String _
                            , ByVal Traceability_ As String _
                            , ByVal AmbientConditionTemperature_ As String _
                            , ByVal AmbientConditionHumidity_ As String _
                            , ByVal AmbientConditionDesc_ As String _
                            , ByVal Method_ As String _
                            , ByVal Reference_ As String _
                            , ByVal AccomplishedBy_ As Object _
                            , ByVal ApprovedBy_ As Object _
                            , ByVal DocLanguage_ As String _
                            , ByVal IsFinish_ As Boolean _
                            , ByVal ReportPageCounts_ As Integer _
                            , ByVal DueDateDesc_ As String _
                            , ByVal RangeValue_ As String _
                            , ByVal Resolution_ As String _
                            , ByVal Location_ As String _
                            , ByVal SK_Quantity_ID_ As Object _
                            , ByVal RowDesc_ As String _
                            ) As Boolean
        Dim MustReturn As Boolean = False
        Dim Cmd As New SqlClient.SqlCommand

        Try

            ' Same -1 to NULL convention as Insert_, so a cleared choice on edit becomes NULL in
            ' the stored row.
            If AccomplishedBy_ = -1 Then
                AccomplishedBy_ = DBNull.Value
            End If
            If ApprovedBy_ = -1 Then
                ApprovedBy_ = DBNull.Value
            End If
            If GN_Person_GN_Fix_PersonType_ID_ = -1 Then
                GN_Person_GN_Fix_PersonType_ID_ = DBNull.Value
            End If
            If SK_Quantity_ID_ = -1 Then
                SK_Quantity_ID_ = DBNull.Value
            End If

            Dim IssueDate_ = ERP_Common.Common.Common.MiladiDate_YYYY_MM_DD(IssueFDate_)
            Dim CalibrationDate_ = ERP_Common.Common.Common.MiladiDate_YYYY_MM_DD(CalibrationFDate_)
            Dim DueDate_ = ERP_Common.Common.Common.MiladiDate_YYYY_MM_DD(DueFDate_)

            ' Update audit values: the user comes from CurrentUserInfo_, and the date and time
            ' strings are taken on the client.
            Dim UpdatedBy_ As Integer = CInt(CurrentUserInfo_.RowID)
            Dim FDateUpdate_ = FarsiDate.strFarsiDate
            Dim FTimeUpdate_ = WelmeviaLibrary.Common.Common.MyFormatTime()
            ' These two values carry the <<Sql_Keyword>> prefix, which hands the builder SQL
            ' expression text instead of a literal. GETDATE() therefore reads the server clock,
            ' and (RowUpdateVersion + 1) builds on the row's stored value.
            Dim UpdateServerDateTime_ = "<<Sql_Keyword>> " & "GETDATE()" & " "
            Dim RowUpdateVersion_ = "<<Sql_Keyword>> " & "(RowUpdateVersion + 1)" & " "

            ' 32 names and 32 values, paired by position as in Insert_. GN_Company_ID, InsertedBy,
            ' the insert audit columns, UniqueIdentifierValue and IsTransfered are not in the
            ' lists and keep their stored values.
            Cmd = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, _
                   New Object() {SK_ReceiptD_ID, CertificateNo, WorkNo, IssueFDate, IssueDate, CalibrationFDate, CalibrationDate, DueFDate, DueDate _
                    , Traceability, AmbientConditionTemperature, AmbientConditionHumidity, AmbientConditionDesc, Method, Reference, AccomplishedBy, ApprovedBy _
                    , DocLanguage, GN_Person_GN_Fix_PersonType_ID, IsFinish, ReportPageCounts, DueDateDesc, RangeValue, Resolution, Location _
                    , SK_Quantity_ID _
                    , RowDesc, UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime, RowUpdateVersion _
            }, _
                  New Object() { _
                        SK_ReceiptD_ID_, CertificateNo_, WorkNo_, IssueFDate_, IssueDate_, CalibrationFDate_, CalibrationDate_, DueFDate_, DueDate_ _
                    , Traceability_, AmbientConditionTemperature_, AmbientConditionHumidity_, AmbientConditionDesc_, Method_, Reference_, AccomplishedBy_, ApprovedBy_ _
                    , DocLanguage_, GN_Person_GN_Fix_PersonType_ID_, IsFinish_, ReportPageCounts_, DueDateDesc_, RangeValue_, Resolution_, Location_ _
                    , SK_Quantity_ID_ _
                    , RowDesc_, UpdatedBy_, FDateUpdate_, FTimeUpdate_, UpdateServerDateTime_, RowUpdateVersion_ _
            }, _
                  "(RowID = @RowID)")

            Cmd.Connection = Connection_
            Cmd.Transaction = Transaction_
            ' The WHERE text handed to the builder names @RowID, so the parameter has to be added
            ' under exactly that name before the command runs.
            Cmd.Parameters.AddWithValue("@RowID", RowID_)
            ' ExecuteNonQuery returns the number of rows changed. Zero means no row had this
            ' RowID.
            If Cmd.ExecuteNonQuery() > 0 Then
                MustReturn = True
            End If

        Catch SQLExp As SqlClient.SqlException
            Err_.ErrDesc = SQLExp.Message
            Err_.ErrNumber = Err.Number & "/" & SQLExp.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Update_"
        Catch Exp As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Update_"
        Finally
            Cmd.Dispose()
        End Try

        Return MustReturn
    End Function
    ''' <summary>
    ''' Stores the transfer-side values TypTit through Emp and the IsTransfered flag on one row.
    ''' Returns True only when a row changed, and leaves RowUpdateVersion and the update audit
    ''' columns as they were.
    ''' </summary>
    Public Function Update_Transfer_Data(ByVal RowID_ As Long _
                                                 , ByVal TypTit_ As String _
                                                 , ByVal TypInit_ As String _
                                                 , ByVal SaaId_ As Double _
                                                 , ByVal Seri_ As Integer _
                                                 , ByVal DateOfRel_ As Double _
                                                 , ByVal SerialNum_ As String _
                                                 , ByVal AppDate_ As Double _
                                                 , ByVal CalibDate_ As Double _
                                                 , ByVal Expire_Date_ As Double _
                                                 , ByVal Calibrator_ As String _
                                                 , ByVal LabMngr_ As String _
                                                 , ByVal Info_ As String _
                                                 , ByVal Emp_ As String _
                                                 , ByVal IsTransfered_ As Boolean _
                                                 ) As Boolean
        Dim MustReturn As Boolean = False
        Dim Cmd As New SqlClient.SqlCommand

        Try
            ' LeftSide holds the column names and RightSide the values, index for index. Both have
            ' 14 entries and must stay in the same order.
            Dim LeftSide As Object() = _
                                   New Object() { _
                                TypTit _
                                      , TypInit _
                                      , SaaId _
                                      , Seri _
                                      , DateOfRel _
                                      , SerialNum _
                                      , AppDate _
                                      , CalibDate _
                                      , Expire_Date _
                                      , Calibrator _
                                      , LabMngr _
                                      , Info _
                                      , Emp _
                                      , IsTransfered _
                                }
            Dim RightSide As Object() = _
                                   New Object() { _
                                     TypTit_ _
                                      , TypInit_ _
                                      , SaaId_ _
                                      , Seri_ _
                                      , DateOfRel_ _
                                      , SerialNum_ _
                                      , AppDate_ _
                                      , CalibDate_ _
                                      , Expire_Date_ _
                                      , Calibrator_ _
                                      , LabMngr_ _
                                      , Info_ _
                                      , Emp_ _
                                      , IsTransfered_ _
                                }

            Cmd = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, _
                                                                       LeftSide _
                                                                       , RightSide _
                                                                       , "(RowID = @RowID)")

            Cmd.Connection = Connection_
            Cmd.Transaction = Transaction_
            Cmd.Parameters.AddWithValue("@RowID", RowID_)
            If Cmd.ExecuteNonQuery() > 0 Then
                MustReturn = True
            End If


        Catch SQLExp As SqlClient.SqlException
            Err_.ErrDesc = SQLExp.Message
            Err_.ErrNumber = Err.Number & "/" & SQLExp.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Update_Transfer_Data"
        Catch Exp As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Update_Transfer_Data"
        Finally
            Cmd.Dispose()
        End Try

        Return MustReturn
    End Function
    ''' <summary>
    ''' Rewrites only the calibration date pair. Returns True whenever the statement runs without an
    ''' exception, even if no row has RowID_.
    ''' </summary>
    Public Function Update_CalibrationFDate(ByVal RowID_ As Long _
                             , ByVal CalibrationFDate_ As String _
) As Boolean
        Dim MustReturn As Boolean = False
        Dim Cmd As New SqlClient.SqlCommand

        Try

            ' The second column is derived from the F-date string exactly as in Insert_, so the
            ' pair stays consistent after this partial update.
            Dim CalibrationDate_ = ERP_Common.Common.Common.MiladiDate_YYYY_MM_DD(CalibrationFDate_)

            Cmd = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, _
                   New Object() {CalibrationFDate, CalibrationDate}, _
                   New Object() {CalibrationFDate_, CalibrationDate_}, _
                   "(RowID = @RowID)")

            Cmd.Connection = Connection_
            Cmd.Transaction = Transaction_
            Cmd.Parameters.AddWithValue("@RowID", RowID_)
            Cmd.ExecuteNonQuery()

            MustReturn = True

        Catch SQLExp As SqlClient.SqlException
            Err_.ErrDesc = SQLExp.Message
            Err_.ErrNumber = Err.Number & "/" & SQLExp.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Update_CalibrationFDate"
        Catch Exp As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Update_CalibrationFDate"
        Finally
            Cmd.Dispose()
        End Try

        Return MustReturn
    End Function
    ''' <summary>
    ''' Sets the IsHasExcel flag alone. True is returned for any run that does not throw, whatever
    ''' the number of matched rows.
    ''' </summary>
    Public Function Update_IsHasExcel(ByVal RowID_ As Long _
                             , ByVal IsHasExcel_ As Boolean _
) As Boolean
        Dim MustReturn As Boolean = False
        Dim Cmd As New SqlClient.SqlCommand

        Try

            Cmd = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, _
                   New Object() {IsHasExcel}, _
                   New Object() {IsHasExcel_}, _
                   "(RowID = @RowID)")

            Cmd.Connection = Connection_
            Cmd.Transaction = Transaction_
            Cmd.Parameters.AddWithValue("@RowID", RowID_)
            Cmd.ExecuteNonQuery()

            MustReturn = True

        Catch SQLExp As SqlClient.SqlException
            Err_.ErrDesc = SQLExp.Message
            Err_.ErrNumber = Err.Number & "/" & SQLExp.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Update_IsHasExcel"
        Catch Exp As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Update_IsHasExcel"
        Finally
            Cmd.Dispose()
        End Try

        Return MustReturn
    End Function

    ''' <summary>
    ''' Sets the waiting flag, its two descriptions and WaitingForIndex in one statement.
    ''' Select_IsWaitingForCustomerFeedback later finds rows by the flag being true together with
    ''' this index. Returns True for any run that does not throw.
    ''' </summary>
    Public Function Update_IsWaitingForCustomerFeedback(ByVal RowID_ As Long _
                            , ByVal IsWaitingForCustomerFeedback_ As Boolean _
                            , ByVal WaitingForCustomerFeedbackDesc1_ As String _
                            , ByVal WaitingForCustomerFeedbackDesc2_ As String _
                            , ByVal WaitingForIndex_ As Integer _
                            ) As Boolean
        Dim MustReturn As Boolean = False
        Dim Cmd As New SqlClient.SqlCommand

        Try

            Cmd = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, _
                   New Object() {IsWaitingForCustomerFeedback, WaitingForCustomerFeedbackDesc1, WaitingForCustomerFeedbackDesc2, WaitingForIndex}, _
                   New Object() {IsWaitingForCustomerFeedback_, WaitingForCustomerFeedbackDesc1_, WaitingForCustomerFeedbackDesc2_, WaitingForIndex_}, _
                   "(RowID = @RowID)")

            Cmd.Connection = Connection_
            Cmd.Transaction = Transaction_
            Cmd.Parameters.AddWithValue("@RowID", RowID_)
            Cmd.ExecuteNonQuery()

            MustReturn = True

        Catch SQLExp As SqlClient.SqlException
            Err_.ErrDesc = SQLExp.Message
            Err_.ErrNumber = Err.Number & "/" & SQLExp.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Update_IsWaitingForCustomerFeedback"
        Catch Exp As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Update_IsWaitingForCustomerFeedback"
        Finally
            Cmd.Dispose()
        End Try

        Return MustReturn
    End Function

    ''' <summary>
    ''' Deletes by RowID through the instance connection and transaction. True only if a row was
    ''' removed, so deleting the same id twice yields True and then False.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Long) As Boolean
        Dim MustReturn As Boolean = False
        Dim Cmd As New SqlClient.SqlCommand

        Try

            ' Here the builder takes the key column and its value as a pair instead of a WHERE
            ' text, so no @RowID parameter is added by hand.
            Cmd = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Delete_Command(TableName_, _
                                                                      New Object() {RowID}, _
                                                                        New Object() {RowID_})

            Cmd.Connection = Connection_
            Cmd.Transaction = Transaction_
            If Cmd.ExecuteNonQuery() > 0 Then
                MustReturn = True
            End If

        Catch SQLExp As SqlClient.SqlException
            Err_.ErrDesc = SQLExp.Message
            Err_.ErrNumber = Err.Number & "/" & SQLExp.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Delete_"
        Catch Exp As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Delete_"
        Finally
            Cmd.Dispose()
        End Try

        Return MustReturn
    End Function
    ''' <summary>
    ''' Reads every column of one row on a fresh connection and returns the first result table,
    ''' which is empty when no row has RowID_. Unlike the write methods, errors are recorded in Err_
    ''' and then rethrown.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable
        Dim DS As New DataSet
        Dim Da As New SqlClient.SqlDataAdapter
        ' A connection of its own rather than Connection_, so this read does not run inside the
        ' caller's transaction.
        Dim Cn As New SqlClient.SqlConnection(CnString)
        Dim Cmd As New SqlClient.SqlCommand

        Try

            Cn.Open()

            Cmd = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_SelectAll_Command(TableName_, _
                                                                          "RowID = @RowID")


            Cmd.Connection = Cn
            Cmd.Parameters.AddWithValue("@RowID", RowID_)

            Da.SelectCommand = Cmd
            Da.Fill(DS)

        Catch SQLExp As SqlClient.SqlException
            Err_.ErrDesc = SQLExp.Message
            Err_.ErrNumber = Err.Number & "/" & SQLExp.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
            ' Rethrowing after recording keeps Err_ filled for the caller while still stopping
            ' normal flow. CanEdit and CanDelete call this method, so they can throw too.
            Throw
        Catch Exp As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
            Throw
        Finally

            Cmd.Dispose()
            Da.Dispose()
            ' The connection is closed only if Open succeeded, so a failure inside Cn.Open does
            ' not cause a second error here.
            If Cn.State = ConnectionState.Open Then Cn.Close()

        End Try

        Return DS.Tables(0)
    End Function
    ''' <summary>
    ''' Builds the certificate list joined with its receipt detail, receipt header, people, users
    ''' and lookup names. The result is wrapped as derived table Q, so TOP, ORDER BY and the
    ''' caller's Where_ all work on Q's output column names.
    ''' </summary>
    Public Function Select_All(ByVal IsActive_ As Enums.IsActive _
                               , ByVal IsFilterTopN_ As Boolean _
                               , ByVal TopN_ As Integer _
                               , ByVal OrderByField_ As String _
                               , ByVal ExceptionRowID_ As String _
                               , ByVal GN_Person_GN_Fix_PersonType_ID_ As Long _
                               , ByVal SK_Fix_UrgencyType_ID_ As Long _
                               , ByVal SK_Specialist_ID_ As Long _
                               , ByVal SC_UserInfo_ID_Transferee_ As Long _
                               , ByVal FDate_FieldName_ As String _
                               , ByVal FDate_1_ As String _
                               , ByVal FDate_2_ As String _
                               , ByVal DocNo_1_ As String _
                               , ByVal DocNo_2_ As String _
                               , ByVal SearchDocs_ As Enums.SearchDocs _
                               , ByVal IsFinish_Filter_ As IsFinish_Filter _
                               , ByVal ItemName_ As String _
                               , ByVal ItemModel_ As String _
                               , ByVal ItemSerial_ As String _
                               , ByVal CertificateNo_ As String _
                               , ByVal IsHasExcel_ As Boolean _
                               , ByVal Where_ As String _
                               ) As DataTable
        Dim DS As New DataSet
        Dim Da As New SqlClient.SqlDataAdapter
        Dim Cn As New SqlClient.SqlConnection(CnString)
        Dim Cmd As New SqlClient.SqlCommand

        Try
            ' The IsActive text is built once and appended verbatim after the company condition.
            ' IsActive.All adds nothing.
            Dim ActiveCondition = ""

            Select Case IsActive_

                Case Enums.IsActive.All
                    ActiveCondition = ""

                Case Enums.IsActive.OnlySelectOnes
                    ActiveCondition = "and (A.IsActive=1)"

                Case Enums.IsActive.OnlyNotSelectOnes
                    ActiveCondition = "and (A.IsActive=0)"

            End Select

            Dim QuerySTR As String
            QuerySTR = ""
            QuerySTR &= "SELECT " & vbCrLf
            QuerySTR &= " A.RowID" & vbCrLf

            QuerySTR &= ",A.GN_Company_ID, A.SK_ReceiptD_ID, A.CertificateNo, A.WorkNo, A.IssueFDate, A.IssueDate, A.CalibrationFDate, A.CalibrationDate, A.DueFDate, A.DueDate" & vbCrLf
            QuerySTR &= ",A.Traceability, A.AmbientConditionTemperature, A.AmbientConditionHumidity, A.AmbientConditionDesc, A.Method, A.Reference, A.AccomplishedBy, A.ApprovedBy" & vbCrLf
            QuerySTR &= ",A.IsActive, A.RowDesc, A.InsertedBy, A.UpdatedBy, A.FDateInsert, A.FDateUpdate, A.FTimeInsert, A.FTimeUpdate, A.InsertServerDateTime, A.UpdateServerDateTime" & vbCrLf
            QuerySTR &= ",A.RowUpdateVersion, A.UniqueIdentifierValue, A.DocLanguage, A.GN_Person_GN_Fix_PersonType_ID, A.IsFinish, A.ReportPageCounts, A.TypTit, A.TypInit, A.SaaId, A.Seri" & vbCrLf
            ' ISNULL makes a NULL IsHasExcel come back as false, matching the IsHasExcel_ filter
            ' further down.
            QuerySTR &= ",A.DateOfRel, A.SerialNum, A.AppDate, A.CalibDate, A.Expire_Date, A.Calibrator, A.LabMngr,  A.Emp, A.IsTransfered, ISNULL(A.IsHasExcel,'False') AS IsHasExcel, A.IsWaitingForCustomerFeedback " & vbCrLf

            QuerySTR &= ",RD.ItemNo" & vbCrLf
            QuerySTR &= ",RD.ItemName" & vbCrLf
            QuerySTR &= ",RD.ItemSerial" & vbCrLf
            QuerySTR &= ",RD.ItemModel" & vbCrLf
            QuerySTR &= ",RD.ItemCode" & vbCrLf
            QuerySTR &= ",RD.ItemManufacturer" & vbCrLf
            QuerySTR &= ",RD.Calibration" & vbCrLf
            QuerySTR &= ",RD.Repair" & vbCrLf
            QuerySTR &= ",RD.Test" & vbCrLf
            QuerySTR &= ",RD.ApproximateFDateOfReturnItem" & vbCrLf
            QuerySTR &= ",RD.ApproximateDateOfReturnItem" & vbCrLf
            QuerySTR &= ",RD.ScopeOfWork" & vbCrLf
            QuerySTR &= ",RD.CustomerRequest" & vbCrLf
            QuerySTR &= ",RD.WorkPerformedByTheLaboratory" & vbCrLf
            QuerySTR &= ",RD.SpecialistDesc" & vbCrLf
            QuerySTR &= ",RD.IsOutsourc" & vbCrLf
            QuerySTR &= ",RD.OutsourcingDesc" & vbCrLf
            QuerySTR &= ",RD.OutsourcingFDate" & vbCrLf
            QuerySTR &= ",RD.OutsourcingDate" & vbCrLf
            QuerySTR &= ",RD.OutsourcingFTime" & vbCrLf
            QuerySTR &= ",RD.OutsourcingApproximateFDateOfReturn" & vbCrLf
            QuerySTR &= ",RD.OutsourcingApproximateDateOfReturn" & vbCrLf
            QuerySTR &= ",RD.OutsourcingDeliveredFDate" & vbCrLf
            QuerySTR &= ",RD.OutsourcingDeliveredDate" & vbCrLf
            QuerySTR &= ",RD.OutsourcingDeliveredFTime" & vbCrLf
            QuerySTR &= ",RD.IsAssignedToSpecialist" & vbCrLf

            QuerySTR &= ",RH.ReceiptFDate" & vbCrLf
            QuerySTR &= ",RH.ReceiptDate" & vbCrLf
            QuerySTR &= ",RH.DocNo" & vbCrLf


            ' Display names use aliases ending in _N and codes use _C. These aliases are the names
            ' Where_ and OrderByField_ must use, because the outer query sees only Q's columns.
            QuerySTR &= ",U3.RowName AS SC_UserInfo_ID_Transferee_N" & vbCrLf
            QuerySTR &= ",U4.RowName AS AccomplishedBy_N" & vbCrLf
            QuerySTR &= ",U5.RowName AS ApprovedBy_N" & vbCrLf
            QuerySTR &= ",FUT.Caption AS SK_Fix_UrgencyType_ID_N" & vbCrLf
            QuerySTR &= ",L.RowName AS SK_Laboratory_ID_N" & vbCrLf
            QuerySTR &= ",S.RowName AS SK_Specialist_ID_N" & vbCrLf
            ' Three separate person lookups exist. PFPTC/P go through the receipt detail's
            ' contractor, PFPT/P_2 through the receipt header, and PFPT_3/P_3 through the
            ' certificate's own person column; the suffixes keep their output columns apart.
            QuerySTR &= ",PFPTC.RowCode AS GN_Person_GN_Fix_PersonType_ID_Contractor_C" & vbCrLf
            QuerySTR &= ",P.RowName AS GN_Person_GN_Fix_PersonType_ID_Contractor_N" & vbCrLf
            QuerySTR &= ",PFPT.RowCode AS GN_Person_GN_Fix_PersonType_ID_C" & vbCrLf
            QuerySTR &= ",P_2.RowName AS GN_Person_GN_Fix_PersonType_ID_N" & vbCrLf
            QuerySTR &= ",PFPT_3.RowCode AS GN_Person_GN_Fix_PersonType_ID_C_3" & vbCrLf
            QuerySTR &= ",P_3.RowName AS GN_Person_GN_Fix_PersonType_ID_N_3" & vbCrLf

            QuerySTR &= ",QU.RowName AS SK_Quantity_ID_N" & vbCrLf

            QuerySTR &= ",U1.RowName AS InsertedBy_N" & vbCrLf
            QuerySTR &= ",U2.RowName AS UpdatedBy_N" & vbCrLf

            QuerySTR &= "FROM SK_CertificateH A " & vbCrLf
            ' Every join is LEFT, so a certificate stays in the list even if its receipt detail or
            ' any looked-up row is missing. The joined columns are then NULL.
            QuerySTR &= "LEFT JOIN SK_ReceiptD RD ON A.SK_ReceiptD_ID = RD.RowID" & vbCrLf
            QuerySTR &= "LEFT JOIN SC_UserInfo U3 ON RD.SC_UserInfo_ID_Transferee = U3.RowID" & vbCrLf
            QuerySTR &= "LEFT JOIN SC_UserInfo U4 ON A.AccomplishedBy = U4.RowID" & vbCrLf
            QuerySTR &= "LEFT JOIN SC_UserInfo U5 ON A.ApprovedBy = U5.RowID" & vbCrLf
            QuerySTR &= "LEFT JOIN SK_Fix_UrgencyType FUT ON RD.SK_Fix_UrgencyType_ID = FUT.RowID" & vbCrLf
            QuerySTR &= "LEFT JOIN SK_Laboratory L ON RD.SK_Laboratory_ID = L.RowID" & vbCrLf
            QuerySTR &= "LEFT JOIN SK_Specialist S ON RD.SK_Specialist_ID = S.RowID" & vbCrLf
            QuerySTR &= "LEFT JOIN GN_Person_GN_Fix_PersonType PFPTC ON RD.GN_Person_GN_Fix_PersonType_ID_Contractor = PFPTC.RowID" & vbCrLf
            QuerySTR &= "LEFT JOIN GN_Person P ON PFPTC.GN_Person_ID = P.RowID" & vbCrLf

            QuerySTR &= "LEFT JOIN SK_ReceiptH RH ON RD.SK_ReceiptH_ID = RH.RowID" & vbCrLf
            QuerySTR &= "LEFT JOIN GN_Person_GN_Fix_PersonType PFPT ON RH.GN_Person_GN_Fix_PersonType_ID = PFPT.RowID" & vbCrLf
            QuerySTR &= "LEFT JOIN GN_Person P_2 ON PFPT.GN_Person_ID = P_2.RowID" & vbCrLf

            QuerySTR &= "LEFT JOIN GN_Person_GN_Fix_PersonType PFPT_3 ON A.GN_Person_GN_Fix_PersonType_ID = PFPT_3.RowID" & vbCrLf
            QuerySTR &= "LEFT JOIN GN_Person P_3 ON PFPT_3.GN_Person_ID = P_3.RowID" & vbCrLf
            QuerySTR &= "LEFT JOIN SK_Quantity QU ON A.SK_Quantity_ID = QU.RowID" & vbCrLf

            QuerySTR &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
            QuerySTR &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
            ' WHERE (1=1) lets every later condition start with AND, whether or not earlier ones
            ' were added.
            QuerySTR &= "WHERE (1=1)" & vbCrLf
            QuerySTR &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            QuerySTR &= ActiveCondition & vbCrLf

            ' -1 in any of these four ids means "do not filter on it".
            If SC_UserInfo_ID_Transferee_ <> -1 Then
                QuerySTR &= "AND (RD.SC_UserInfo_ID_Transferee = @SC_UserInfo_ID_Transferee)" & vbCrLf
            End If
            If SK_Fix_UrgencyType_ID_ <> -1 Then
                QuerySTR &= "AND (RD.SK_Fix_UrgencyType_ID = @SK_Fix_UrgencyType_ID)" & vbCrLf
            End If
            If SK_Specialist_ID_ <> -1 Then
                QuerySTR &= "AND (RD.SK_Specialist_ID = @SK_Specialist_ID)" & vbCrLf
            End If
            ' This filter compares the receipt header's person column,
            ' RH.GN_Person_GN_Fix_PersonType_ID, not the certificate's own column
            ' A.GN_Person_GN_Fix_PersonType_ID.
            If GN_Person_GN_Fix_PersonType_ID_ <> -1 Then
                QuerySTR &= "AND (RH.GN_Person_GN_Fix_PersonType_ID = @GN_Person_GN_Fix_PersonType_ID)" & vbCrLf
            End If

            ' ByFDate compares the column named by FDate_FieldName_ against the two bounds.
            ' BETWEEN includes both ends, so equal bounds select a single value. SearchDocs.All
            ' adds no condition.
            Select Case SearchDocs_
                Case Enums.SearchDocs.ByFDate

                    ' A column name cannot be passed as a parameter, so it is put in square
                    ' brackets with any ] doubled. "Issue]FDate" becomes [Issue]]FDate], which SQL
                    ' Server reads as one identifier.
                    QuerySTR &= "AND (A.[" & Replace(FDate_FieldName_, "]", "]]") & "] BETWEEN @FDate_1 AND @FDate_2 )" & vbCrLf

                Case Enums.SearchDocs.ByDocNo
                    ' The bounds are bound as strings, and the comparison follows CertificateNo's
                    ' column type. For a text column it is lexical, so "10" lies between "1" and
                    ' "2".
                    QuerySTR &= "AND (A.CertificateNo BETWEEN @DocNo_1 AND @DocNo_2 )" & vbCrLf
                Case Enums.SearchDocs.All
            End Select

            Select Case IsFinish_Filter_

                Case IsFinish_Filter.در_حال_انجام
                    ' SQL Server converts the literals 'False' and 'True' when it compares them
                    ' with a bit column. A NULL IsFinish matches neither filter.
                    QuerySTR &= "AND (A.IsFinish = 'False')" & vbCrLf

                Case IsFinish_Filter.پایان_کار
                    QuerySTR &= "AND (A.IsFinish = 'True')" & vbCrLf

                Case IsFinish_Filter.نمایش_همه

            End Select

            ' The string arguments are trimmed before each test, so none of them may be Nothing. A
            ' blank or space-only value skips its condition.
            If ExceptionRowID_.Trim.Length > 0 Then
                QuerySTR &= "AND (A.RowID <> @ExceptionRowID)" & vbCrLf
            End If

            If ItemName_.Trim.Length > 0 Then
                ' Substring search: an ItemName_ of "ab" matches "xaby". The value is bound as a
                ' parameter but is still read as a LIKE pattern, so a % or _ typed by the user
                ' acts as a wildcard. The same applies to the model, serial and certificate number
                ' filters below.
                QuerySTR &= "AND (RD.ItemName LIKE N'%' + @ItemName + '%' )" & vbCrLf
            End If

            If ItemModel_.Trim.Length > 0 Then
                QuerySTR &= "AND (RD.ItemModel LIKE N'%' + @ItemModel + '%' )" & vbCrLf
            End If

            If ItemSerial_.Trim.Length > 0 Then
                QuerySTR &= "AND (RD.ItemSerial LIKE N'%' + @ItemSerial + '%' )" & vbCrLf
            End If

            If CertificateNo_.Trim.Length > 0 Then
                QuerySTR &= "AND (A.CertificateNo LIKE N'%' + @CertificateNo + '%' )" & vbCrLf
            End If


            ' Only True narrows the list, to rows whose attachment flag is set. False returns rows
            ' whatever the flag.
            If IsHasExcel_ Then
                QuerySTR &= "AND ((ISNULL(A.IsHasExcel,'False'))='True') " & vbCrLf
            End If

            QuerySTR &= "" & vbCrLf

            Dim QueryBuilder = ""
            ' READ UNCOMMITTED on this session lets the query read rows from transactions that
            ' have not committed yet. That includes rows written through Connection_ by this
            ' class.
            QueryBuilder &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            QueryBuilder &= "SELECT " & " " & vbCrLf

            ' TopN_ is an Integer converted to text, so it needs no parameter. When IsFilterTopN_
            ' is False, TopN_ is ignored.
            If IsFilterTopN_ Then
                QueryBuilder &= "TOP(" & TopN_.ToString & ")" & vbCrLf
            End If

            QueryBuilder &= " * FROM " & vbCrLf
            QueryBuilder &= "(" & QuerySTR & ")Q" & vbCrLf

            ' Where_ is appended to the outer query as raw SQL after WHERE (1=1). It must be empty
            ' or start with AND or OR, and it may refer only to Q's output columns.
            QueryBuilder &= "WHERE (1=1) " & vbCrLf
            QueryBuilder &= Where_ & vbCrLf

            ' Sorting happens only together with TOP. It is descending on a bracket-quoted output
            ' column of Q, with ] doubled as for FDate_FieldName_. For example, "RowID" with TopN_
            ' 50 returns the 50 highest ids. Without TOP no ORDER BY is added.
            If IsFilterTopN_ AndAlso OrderByField_.Trim.Length > 0 Then
                QueryBuilder &= "ORDER BY [" & Replace(OrderByField_.Trim, "]", "]]") & "] DESC" & vbCrLf
            End If

            QueryBuilder &= "" & vbCrLf

            Cn.Open()


            With Cmd

                .Connection = Cn
                .CommandType = CommandType.Text
                .CommandText = QueryBuilder

                With .Parameters
                    ' Every parameter is added whichever filters were chosen. Those the final text
                    ' does not name are simply unused.
                    .AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                    .AddWithValue("@SC_UserInfo_ID_Transferee", SC_UserInfo_ID_Transferee_)
                    .AddWithValue("@SK_Fix_UrgencyType_ID", SK_Fix_UrgencyType_ID_)
                    .AddWithValue("@SK_Specialist_ID", SK_Specialist_ID_)
                    .AddWithValue("@GN_Person_GN_Fix_PersonType_ID", GN_Person_GN_Fix_PersonType_ID_)
                    .AddWithValue("@FDate_1", FDate_1_)
                    .AddWithValue("@FDate_2", FDate_2_)
                    .AddWithValue("@DocNo_1", DocNo_1_)
                    .AddWithValue("@DocNo_2", DocNo_2_)
                    .AddWithValue("@ItemName", ItemName_)
                    .AddWithValue("@ItemModel", ItemModel_)
                    .AddWithValue("@ItemSerial", ItemSerial_)
                    .AddWithValue("@CertificateNo", CertificateNo_)
                    ' Bound as the caller's string and compared with A.RowID, so SQL Server
                    ' converts it; when the filter is active it must hold a number.
                    .AddWithValue("@ExceptionRowID", ExceptionRowID_)
                End With

            End With

            Da.SelectCommand = Cmd
            ' Fill creates the first table in DS, which is what the method returns.
            Da.Fill(DS)

        Catch SQLExp As SqlClient.SqlException
            Err_.ErrDesc = SQLExp.Message
            Err_.ErrNumber = Err.Number & "/" & SQLExp.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Select_All"
            Throw
        Catch Exp As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Select_All"
            Throw
        Finally
            Cmd.Dispose()
            Da.Dispose()
            If Cn.State = ConnectionState.Open Then Cn.Close()

        End Try

        Return DS.Tables(0)
    End Function
    ''' <summary>
    ''' Lists the distinct non-empty Reference values of the company's certificates with the
    ''' calibration F-date and the item name, model and manufacturer. The same Reference therefore
    ''' appears once for each distinct combination of those columns.
    ''' </summary>
    Public Function Select_Reference(ByVal IsActive_ As Enums.IsActive _
                                 , ByVal Where_ As String _
                                 ) As DataTable
        Dim DS As New DataSet
        Dim Da As New SqlClient.SqlDataAdapter
        Dim Cn As New SqlClient.SqlConnection(CnString)
        Dim Cmd As New SqlClient.SqlCommand

        Try
            Dim ActiveCondition = ""

            Select Case IsActive_

                Case Enums.IsActive.All
                    ActiveCondition = ""

                Case Enums.IsActive.OnlySelectOnes
                    ActiveCondition = "and (A.IsActive=1)"

                Case Enums.IsActive.OnlyNotSelectOnes
                    ActiveCondition = "and (A.IsActive=0)"

            End Select

            Dim QuerySTR As String
            QuerySTR = ""
            ' SQL Server accepts ORDER BY inside a derived table only when TOP is present.
            ' TOP(9000000) is what lets the ORDER BY below stay inside Q.
            QuerySTR &= "SELECT DISTINCT TOP(9000000) A.Reference" & vbCrLf

            QuerySTR &= ",A.CalibrationFDate" & vbCrLf

            QuerySTR &= ",RD.ItemName" & vbCrLf
            QuerySTR &= ",RD.ItemModel" & vbCrLf
            QuerySTR &= ",RD.ItemManufacturer" & vbCrLf


            QuerySTR &= "FROM SK_CertificateH A " & vbCrLf
            QuerySTR &= "LEFT JOIN SK_ReceiptD RD ON A.SK_ReceiptD_ID = RD.RowID" & vbCrLf

            QuerySTR &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            ' LEN ignores trailing spaces, so NULL, empty and space-only references such as "   "
            ' are all dropped.
            QuerySTR &= "AND (LEN(ISNULL(A.Reference,'')) > 0 )" & vbCrLf
            QuerySTR &= ActiveCondition & vbCrLf

            QuerySTR &= "ORDER BY A.CalibrationFDate DESC" & vbCrLf


            Dim QueryBuilder = ""
            QueryBuilder &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            QueryBuilder &= "SELECT * FROM " & vbCrLf
            QueryBuilder &= "(" & QuerySTR & ")Q" & vbCrLf

            QueryBuilder &= "WHERE (1=1) " & vbCrLf
            QueryBuilder &= Where_ & vbCrLf

            QueryBuilder &= "" & vbCrLf


            Cn.Open()


            With Cmd

                .Connection = Cn
                .CommandType = CommandType.Text
                .CommandText = QueryBuilder
                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)

            End With

            Da.SelectCommand = Cmd
            Da.Fill(DS)

        Catch SQLExp As SqlClient.SqlException
            Err_.ErrDesc = SQLExp.Message
            Err_.ErrNumber = Err.Number & "/" & SQLExp.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Select_Reference"
            Throw
        Catch Exp As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Select_Reference"
            Throw
        Finally

            Cmd.Dispose()
            Da.Dispose()
            If Cn.State = ConnectionState.Open Then Cn.Close()

        End Try

        Return DS.Tables(0)


    End Function
    ''' <summary>
    ''' Reads SK_ReceiptD, not certificates. It lists the company's receipt detail rows that are not
    ''' transferred, not delivered and not yet linked to any sale invoice line.
    ''' Get_Count_For_SaleInvoiceD counts the same set.
    ''' </summary>
    Public Function Select_For_SaleInvoiceD(ByVal IsActive_ As Enums.IsActive _
                               , ByVal Where_ As String _
                               ) As DataTable
        Dim DS As New DataSet
        Dim Da As New SqlClient.SqlDataAdapter
        Dim Cn As New SqlClient.SqlConnection(CnString)
        Dim Cmd As New SqlClient.SqlCommand

        Try
            Dim ActiveCondition = ""

            Select Case IsActive_

                Case Enums.IsActive.All
                    ActiveCondition = ""

                Case Enums.IsActive.OnlySelectOnes
                    ActiveCondition = "and (A.IsActive=1)"

                Case Enums.IsActive.OnlyNotSelectOnes
                    ActiveCondition = "and (A.IsActive=0)"

            End Select

            Dim QuerySTR As String
            QuerySTR = ""
            QuerySTR &= "SELECT A.RowID" & vbCrLf

            QuerySTR &= ",A.ItemNo" & vbCrLf
            QuerySTR &= ",A.ItemName" & vbCrLf
            QuerySTR &= ",PFPT.RowCode AS GN_Person_GN_Fix_PersonType_ID_C" & vbCrLf
            QuerySTR &= ",P.RowName AS GN_Person_GN_Fix_PersonType_ID_N" & vbCrLf
            QuerySTR &= ",RH.ReceiptFDate" & vbCrLf
            QuerySTR &= ",A.ApproximateFDateOfReturnItem" & vbCrLf

            QuerySTR &= "FROM SK_ReceiptD A " & vbCrLf
            ' This LEFT JOIN, together with the IS NULL test below, keeps only detail rows that
            ' have no link row in SK_SaleInvoiceD_ReceiptD.
            QuerySTR &= "LEFT JOIN SK_SaleInvoiceD_ReceiptD SIDRD ON A.RowID = SIDRD.SK_ReceiptD_ID" & vbCrLf

            QuerySTR &= "LEFT JOIN SK_ReceiptH RH ON A.SK_ReceiptH_ID = RH.RowID" & vbCrLf
            QuerySTR &= "LEFT JOIN GN_Person_GN_Fix_PersonType PFPT ON RH.GN_Person_GN_Fix_PersonType_ID = PFPT.RowID" & vbCrLf
            QuerySTR &= "LEFT JOIN GN_Person P ON PFPT.GN_Person_ID = P.RowID" & vbCrLf

            QuerySTR &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            ' A NULL IsTransfered does not equal 'False', so such rows are left out. IsDelivered,
            ' by contrast, is wrapped in ISNULL, so a NULL there counts as not delivered.
            QuerySTR &= "AND (A.IsTransfered = 'False')" & vbCrLf

            QuerySTR &= "AND (ISNULL(A.IsDelivered,'False') = 'False')" & vbCrLf
            QuerySTR &= "AND (SIDRD.SK_ReceiptD_ID IS NULL)" & vbCrLf

            ' Here alias A is SK_ReceiptD, so the active filter applies to the receipt detail's
            ' IsActive column.
            QuerySTR &= ActiveCondition & vbCrLf

            QuerySTR &= "" & vbCrLf

            Dim QueryBuilder = ""
            QueryBuilder &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            QueryBuilder &= "SELECT * FROM " & vbCrLf
            QueryBuilder &= "(" & QuerySTR & ")Q" & vbCrLf

            QueryBuilder &= "WHERE (1=1) " & vbCrLf
            QueryBuilder &= Where_ & vbCrLf

            QueryBuilder &= "" & vbCrLf


            Cn.Open()


            With Cmd

                .Connection = Cn
                .CommandType = CommandType.Text
                .CommandText = QueryBuilder
                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
            End With

            Da.SelectCommand = Cmd
            Da.Fill(DS)

        Catch SQLExp As SqlClient.SqlException
            Err_.ErrDesc = SQLExp.Message
            Err_.ErrNumber = Err.Number & "/" & SQLExp.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Select_For_SaleInvoiceD"
            Throw
        Catch Exp As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Select_For_SaleInvoiceD"
            Throw
        Finally

            Cmd.Dispose()
            Da.Dispose()
            If Cn.State = ConnectionState.Open Then Cn.Close()

        End Try

        Return DS.Tables(0)
    End Function
    ''' <summary>
    ''' Lists the distinct non-empty Method values with the item name, model and manufacturer, for
    ''' the company and the chosen active state. The caller's Where_ narrows the result further on
    ''' those output columns.
    ''' </summary>
    Public Function Select_Method(ByVal IsActive_ As Enums.IsActive _
                               , ByVal Where_ As String _
                               ) As DataTable
        Dim DS As New DataSet
        Dim Da As New SqlClient.SqlDataAdapter
        Dim Cn As New SqlClient.SqlConnection(CnString)
        Dim Cmd As New SqlClient.SqlCommand

        Try
            Dim ActiveCondition = ""

            Select Case IsActive_

                Case Enums.IsActive.All
                    ActiveCondition = ""

                Case Enums.IsActive.OnlySelectOnes
                    ActiveCondition = "and (A.IsActive=1)"

                Case Enums.IsActive.OnlyNotSelectOnes
                    ActiveCondition = "and (A.IsActive=0)"

            End Select

            Dim QuerySTR As String
            QuerySTR = ""
            QuerySTR &= "SELECT DISTINCT A.Method" & vbCrLf

            QuerySTR &= ",RD.ItemName" & vbCrLf
            QuerySTR &= ",RD.ItemModel" & vbCrLf
            QuerySTR &= ",RD.ItemManufacturer" & vbCrLf

            QuerySTR &= "FROM SK_CertificateH A " & vbCrLf
            QuerySTR &= "LEFT JOIN SK_ReceiptD RD ON A.SK_ReceiptD_ID = RD.RowID" & vbCrLf

            QuerySTR &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf

            ' As in Select_Reference, LEN over ISNULL drops NULL, empty and space-only methods.
            QuerySTR &= "AND ( LEN(ISNULL(A.Method,'')) > 0 )" & vbCrLf

            QuerySTR &= ActiveCondition & vbCrLf

            QuerySTR &= "" & vbCrLf

            Dim QueryBuilder = ""
            QueryBuilder &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            QueryBuilder &= "SELECT * FROM " & vbCrLf
            QueryBuilder &= "(" & QuerySTR & ")Q" & vbCrLf

            QueryBuilder &= "WHERE (1=1) " & vbCrLf
            QueryBuilder &= Where_ & vbCrLf

            QueryBuilder &= "" & vbCrLf


            Cn.Open()


            With Cmd

                .Connection = Cn
                .CommandType = CommandType.Text
                .CommandText = QueryBuilder
                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
            End With

            Da.SelectCommand = Cmd
            Da.Fill(DS)

        Catch SQLExp As SqlClient.SqlException
            Err_.ErrDesc = SQLExp.Message
            Err_.ErrNumber = Err.Number & "/" & SQLExp.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Select_Method"
            Throw
        Catch Exp As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Select_Method"
            Throw
        Finally

            Cmd.Dispose()
            Da.Dispose()
            If Cn.State = ConnectionState.Open Then Cn.Close()

        End Try

        Return DS.Tables(0)
    End Function
    ''' <summary>
    ''' Lists the company's certificates whose waiting flag is true and whose WaitingForIndex equals
    ''' the argument, as set by Update_IsWaitingForCustomerFeedback, together with customer and item
    ''' details. No IsActive filter is applied, and rows with a NULL flag are excluded.
    ''' </summary>
    Public Function Select_IsWaitingForCustomerFeedback(ByVal WaitingForIndex_ As Integer _
                            , ByVal Where_ As String _
) As DataTable
        Dim DS As New DataSet
        Dim Da As New SqlClient.SqlDataAdapter
        Dim Cn As New SqlClient.SqlConnection(CnString)
        Dim Cmd As New SqlClient.SqlCommand

        Try

            Dim QuerySTR As String
            QuerySTR = ""
            QuerySTR &= "SELECT A.RowID" & vbCrLf

            QuerySTR &= ",A.CertificateNo" & vbCrLf
            QuerySTR &= ",PFPT.RowCode AS GN_Person_GN_Fix_PersonType_ID_C" & vbCrLf
            QuerySTR &= ",P.RowName AS GN_Person_ID_N" & vbCrLf
            QuerySTR &= ",RD.ItemCode" & vbCrLf
            QuerySTR &= ",RD.ItemSerial" & vbCrLf
            QuerySTR &= ",RD.ItemModel" & vbCrLf
            QuerySTR &= ",RD.ItemName" & vbCrLf

            QuerySTR &= "FROM SK_CertificateH A " & vbCrLf
            ' The customer shown comes from the certificate's own person column, not from the
            ' receipt header as in Select_All's unsuffixed _C/_N pair.
            QuerySTR &= "LEFT JOIN GN_Person_GN_Fix_PersonType PFPT ON A.GN_Person_GN_Fix_PersonType_ID = PFPT.RowID" & vbCrLf
            QuerySTR &= "LEFT JOIN GN_Person P ON PFPT.GN_Person_ID = P.RowID" & vbCrLf
            QuerySTR &= "LEFT JOIN SK_ReceiptD RD ON A.SK_ReceiptD_ID = RD.RowID" & vbCrLf

            QuerySTR &= "WHERE (1=1)" & vbCrLf
            QuerySTR &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            QuerySTR &= "AND (A.IsWaitingForCustomerFeedback = 'True')" & vbCrLf
            QuerySTR &= "AND (A.WaitingForIndex = @WaitingForIndex)" & vbCrLf

            Dim QueryBuilder = ""
            QueryBuilder &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            QueryBuilder &= "SELECT * FROM " & vbCrLf
            QueryBuilder &= "(" & QuerySTR & ")Q" & vbCrLf

            QueryBuilder &= "WHERE (1=1) " & vbCrLf
            QueryBuilder &= Where_ & vbCrLf

            QueryBuilder &= "" & vbCrLf


            Cn.Open()


            With Cmd

                .Connection = Cn
                .CommandType = CommandType.Text
                .CommandText = QueryBuilder

                With .Parameters
                    .AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                    .AddWithValue("@WaitingForIndex", WaitingForIndex_)
                End With

            End With

            Da.SelectCommand = Cmd
            Da.Fill(DS)

        Catch SQLExp As SqlClient.SqlException
            Err_.ErrDesc = SQLExp.Message
            Err_.ErrNumber = Err.Number & "/" & SQLExp.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Select_IsWaitingForCustomerFeedback"
            Throw
        Catch Exp As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Select_IsWaitingForCustomerFeedback"
            Throw
        Finally

            Cmd.Dispose()
            Da.Dispose()
            If Cn.State = ConnectionState.Open Then Cn.Close()

        End Try

        Return DS.Tables(0)
    End Function
    ''' <summary>
    ''' Returns True when no other certificate of the current company has this number in any of
    ''' three forms: as given, after GetFarsi, or after GetArabic. Pass the edited row's RowID_ so
    ''' the row is not counted against itself. A database error gives False, so a failed check reads
    ''' as "not unique".
    ''' </summary>
    Public Function IsUnique_CertificateNo(ByVal CertificateNo_ As String, ByVal RowID_ As Long) As Boolean
        Dim MustReturn As Boolean = False
        Dim Cn As New SqlClient.SqlConnection(CnString)
        Dim Cmd As New SqlClient.SqlCommand
        Dim QueryStr As String

        Try

            QueryStr = ""
            QueryStr &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            QueryStr &= "SELECT COUNT(*) " & vbCrLf

            QueryStr &= "FROM SK_CertificateH A" & vbCrLf
            QueryStr &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf

            ' Matching all three variants treats numbers that GetFarsi or GetArabic map onto an
            ' existing stored value as duplicates.
            QueryStr &= "AND ((A.CertificateNo = @CertificateNo)" & vbCrLf
            QueryStr &= "OR (A.CertificateNo = @CertificateNo_Farsi)" & vbCrLf
            QueryStr &= "OR (A.CertificateNo = @CertificateNo_Arabic))" & vbCrLf

            QueryStr &= "AND (A.RowID <> @RowID)" & vbCrLf
            QueryStr &= "" & vbCrLf

            Cn.Open()
            With Cmd
                .Connection = Cn
                ' CommandTimeout is measured in seconds, so this check may wait up to 2000 seconds
                ' before failing.
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = QueryStr
                With .Parameters
                    .AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                    .AddWithValue("@CertificateNo", CertificateNo_)
                    .AddWithValue("@CertificateNo_Farsi", WelmeviaLibrary.WelmeviaValidation.Validating.GetFarsi(CertificateNo_))
                    .AddWithValue("@CertificateNo_Arabic", WelmeviaLibrary.WelmeviaValidation.Validating.GetArabic(CertificateNo_))
                    .AddWithValue("@RowID", RowID_)
                End With

                ' COUNT(*) always returns one row, and 0 means unique. For example, two other rows
                ' sharing the number give a count of 2 and a result of False.
                If System.Convert.ToInt64(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(.ExecuteScalar, 0)) = 0 Then
                    MustReturn = True
                Else
                    MustReturn = False
                End If

            End With


        Catch SQLExp As SqlClient.SqlException
            Err_.ErrDesc = SQLExp.Message
            Err_.ErrNumber = Err.Number & "/" & SQLExp.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "IsUnique_CertificateNo"
        Catch Exp As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "IsUnique_CertificateNo"
        Finally

            ' The command is released only by dropping the reference. The connection is closed,
            ' and only if Open succeeded.
            Cmd = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()

        End Try

        Return MustReturn
    End Function
    ''' <summary>
    ''' Same pattern for the receipt detail link: True when no other certificate of the company
    ''' refers to SK_ReceiptD_ID_. Callers that check before saving keep at most one certificate per
    ''' receipt detail.
    ''' </summary>
    Public Function IsUnique_SK_ReceiptD_ID(ByVal SK_ReceiptD_ID_ As Long, ByVal RowID_ As Long) As Boolean
        Dim MustReturn As Boolean = False
        Dim Cn As New SqlClient.SqlConnection(CnString)
        Dim Cmd As New SqlClient.SqlCommand
        Dim QueryStr As String

        Try

            QueryStr = ""
            QueryStr &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            QueryStr &= "SELECT COUNT(*) " & vbCrLf

            QueryStr &= "FROM SK_CertificateH A" & vbCrLf
            QueryStr &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf

            QueryStr &= "AND (A.SK_ReceiptD_ID = @SK_ReceiptD_ID)" & vbCrLf

            QueryStr &= "AND (A.RowID <> @RowID)" & vbCrLf
            QueryStr &= "" & vbCrLf

            Cn.Open()
            With Cmd
                .Connection = Cn
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = QueryStr
                With .Parameters
                    .AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                    .AddWithValue("@SK_ReceiptD_ID", SK_ReceiptD_ID_)
                    .AddWithValue("@RowID", RowID_)
                End With

                If System.Convert.ToInt64(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(.ExecuteScalar, 0)) = 0 Then
                    MustReturn = True
                Else
                    MustReturn = False
                End If

            End With


        Catch SQLExp As SqlClient.SqlException
            Err_.ErrDesc = SQLExp.Message
            Err_.ErrNumber = Err.Number & "/" & SQLExp.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "IsUnique_SK_ReceiptD_ID"
        Catch Exp As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "IsUnique_SK_ReceiptD_ID"
        Finally

            Cmd = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()

        End Try

        Return MustReturn
    End Function

    ''' <summary>
    ''' Returns the stored certificate number, or "" when the row is missing, the column is NULL or
    ''' the query fails. The lookup uses RowID alone, with no company condition.
    ''' </summary>
    Public Function Get_CertificateNo(ByVal RowID_ As Long) As String
        Dim MustReturn As String = ""
        Dim Cn As New SqlClient.SqlConnection(CnString)
        Dim Cmd As New SqlClient.SqlCommand
        Dim QueryStr As String

        Try

            QueryStr = ""
            QueryStr &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            QueryStr &= "SELECT A.CertificateNo " & vbCrLf

            QueryStr &= "FROM SK_CertificateH A" & vbCrLf
            QueryStr &= "WHERE (A.RowID = @RowID)" & vbCrLf

            QueryStr &= "" & vbCrLf

            Cn.Open()
            With Cmd
                .Connection = Cn
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = QueryStr
                With .Parameters
                    .AddWithValue("@RowID", RowID_)
                End With

                ' GetStringValue is given "" as the fallback, so callers cannot tell an empty
                ' number from a missing row.
                MustReturn = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(.ExecuteScalar, "")

            End With


        Catch SQLExp As SqlClient.SqlException
            Err_.ErrDesc = SQLExp.Message
            Err_.ErrNumber = Err.Number & "/" & SQLExp.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Get_CertificateNo"
        Catch Exp As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Get_CertificateNo"
        Finally

            Cmd = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()

        End Try

        Return MustReturn
    End Function
    ''' <summary>
    ''' -1 is both the initial value and the fallback passed to GetNumericValue. An error or an
    ''' empty result therefore comes back as -1, the same "none" value that Insert_ accepts.
    ''' </summary>
    Public Function Get_SK_ReceiptD_ID(ByVal RowID_ As Long) As Long
        Dim MustReturn As Long = -1
        Dim Cn As New SqlClient.SqlConnection(CnString)
        Dim Cmd As New SqlClient.SqlCommand
        Dim QueryStr As String

        Try

            QueryStr = ""
            QueryStr &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            QueryStr &= "SELECT A.SK_ReceiptD_ID " & vbCrLf

            QueryStr &= "FROM SK_CertificateH A" & vbCrLf
            QueryStr &= "WHERE (A.RowID = @RowID)" & vbCrLf

            QueryStr &= "" & vbCrLf

            Cn.Open()
            With Cmd
                .Connection = Cn
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = QueryStr
                With .Parameters
                    .AddWithValue("@RowID", RowID_)
                End With

                MustReturn = System.Convert.ToInt64(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(.ExecuteScalar, -1))

            End With


        Catch SQLExp As SqlClient.SqlException
            Err_.ErrDesc = SQLExp.Message
            Err_.ErrNumber = Err.Number & "/" & SQLExp.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Get_SK_ReceiptD_ID"
        Catch Exp As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Get_SK_ReceiptD_ID"
        Finally

            Cmd = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()

        End Try

        Return MustReturn
    End Function
    ''' <summary>
    ''' Follows certificate to receipt detail to receipt header and returns the header's person
    ''' link, not the certificate's own GN_Person_GN_Fix_PersonType_ID column. A break anywhere in
    ''' the LEFT JOIN chain yields NULL, which is handed to GetNumericValue with -1 as the fallback.
    ''' </summary>
    Public Function Get_GN_Person_GN_Fix_PersonType_ID(ByVal RowID_ As Long) As Long
        Dim MustReturn As Long = -1
        Dim Cn As New SqlClient.SqlConnection(CnString)
        Dim Cmd As New SqlClient.SqlCommand
        Dim QueryStr As String

        Try

            QueryStr = ""
            QueryStr &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            QueryStr &= "SELECT RH.GN_Person_GN_Fix_PersonType_ID" & vbCrLf

            QueryStr &= "FROM SK_CertificateH A" & vbCrLf
            QueryStr &= "LEFT JOIN SK_ReceiptD RD ON A.SK_ReceiptD_ID = RD.RowID" & vbCrLf
            QueryStr &= "LEFT JOIN SK_ReceiptH RH ON RD.SK_ReceiptH_ID = RH.RowID" & vbCrLf
            QueryStr &= "WHERE (A.RowID = @RowID)" & vbCrLf

            QueryStr &= "" & vbCrLf

            Cn.Open()
            With Cmd
                .Connection = Cn
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = QueryStr
                With .Parameters
                    .AddWithValue("@RowID", RowID_)
                End With

                MustReturn = System.Convert.ToInt64(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(.ExecuteScalar, -1))

            End With


        Catch SQLExp As SqlClient.SqlException
            Err_.ErrDesc = SQLExp.Message
            Err_.ErrNumber = Err.Number & "/" & SQLExp.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Get_GN_Person_GN_Fix_PersonType_ID"
        Catch Exp As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Get_GN_Person_GN_Fix_PersonType_ID"
        Finally

            Cmd = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()

        End Try

        Return MustReturn
    End Function
    ''' <summary>
    ''' Returns the receipt header id of the certificate's detail row, with -1 standing for "none"
    ''' as in the other id lookups.
    ''' </summary>
    Public Function Get_SK_ReceiptH_ID(ByVal RowID_ As Long) As Long
        Dim MustReturn As Long = -1
        Dim Cn As New SqlClient.SqlConnection(CnString)
        Dim Cmd As New SqlClient.SqlCommand
        Dim QueryStr As String

        Try

            QueryStr = ""
            QueryStr &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            QueryStr &= "SELECT RD.SK_ReceiptH_ID" & vbCrLf

            QueryStr &= "FROM SK_CertificateH A" & vbCrLf
            QueryStr &= "LEFT JOIN SK_ReceiptD RD ON A.SK_ReceiptD_ID = RD.RowID" & vbCrLf
            QueryStr &= "WHERE (A.RowID = @RowID)" & vbCrLf

            QueryStr &= "" & vbCrLf

            Cn.Open()
            With Cmd
                .Connection = Cn
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = QueryStr
                With .Parameters
                    .AddWithValue("@RowID", RowID_)
                End With

                MustReturn = System.Convert.ToInt64(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(.ExecuteScalar, -1))

            End With


        Catch SQLExp As SqlClient.SqlException
            Err_.ErrDesc = SQLExp.Message
            Err_.ErrNumber = Err.Number & "/" & SQLExp.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Get_SK_ReceiptH_ID"
        Catch Exp As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Get_SK_ReceiptH_ID"
        Finally

            Cmd = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()

        End Try

        Return MustReturn
    End Function
    ''' <summary>
    ''' TOP (1) has no ORDER BY, so when several certificates share a SaaId, any one of them may be
    ''' returned. No company condition applies.
    ''' </summary>
    Public Function Get_RowID_By_SaaId(ByVal SaaId_ As Double) As Long
        Dim MustReturn As Long = -1
        Dim Cn As New SqlClient.SqlConnection(CnString)
        Dim Cmd As New SqlClient.SqlCommand
        Dim QueryStr As String

        Try

            QueryStr = ""
            QueryStr &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            QueryStr &= "SELECT TOP (1) A.RowID" & vbCrLf

            QueryStr &= "FROM SK_CertificateH A" & vbCrLf
            QueryStr &= "WHERE (A.SaaId = @SaaId)" & vbCrLf

            QueryStr &= "" & vbCrLf

            Cn.Open()
            With Cmd
                .Connection = Cn
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = QueryStr
                With .Parameters
                    .AddWithValue("@SaaId", SaaId_)
                End With

                MustReturn = System.Convert.ToInt64(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(.ExecuteScalar, -1))

            End With


        Catch SQLExp As SqlClient.SqlException
            Err_.ErrDesc = SQLExp.Message
            Err_.ErrNumber = Err.Number & "/" & SQLExp.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Get_RowID_By_SaaId"
        Catch Exp As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Get_RowID_By_SaaId"
        Finally

            Cmd = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()

        End Try

        Return MustReturn
    End Function
    ''' <summary>
    ''' Exact match on the number as given, without the GetFarsi and GetArabic variants used by
    ''' IsUnique_CertificateNo and without a company condition. Returns -1 when nothing matches.
    ''' </summary>
    Public Function Get_RowID_By_CertificateNo(ByVal CertificateNo_ As String) As Long
        Dim MustReturn As Long = -1
        Dim Cn As New SqlClient.SqlConnection(CnString)
        Dim Cmd As New SqlClient.SqlCommand
        Dim QueryStr As String

        Try

            QueryStr = ""
            QueryStr &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            QueryStr &= "SELECT TOP (1) A.RowID" & vbCrLf

            QueryStr &= "FROM SK_CertificateH A" & vbCrLf
            QueryStr &= "WHERE (A.CertificateNo = @CertificateNo)" & vbCrLf

            QueryStr &= "" & vbCrLf

            Cn.Open()
            With Cmd
                .Connection = Cn
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = QueryStr
                With .Parameters
                    .AddWithValue("@CertificateNo", CertificateNo_)
                End With

                MustReturn = System.Convert.ToInt64(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(.ExecuteScalar, -1))

            End With


        Catch SQLExp As SqlClient.SqlException
            Err_.ErrDesc = SQLExp.Message
            Err_.ErrNumber = Err.Number & "/" & SQLExp.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Get_RowID_By_CertificateNo"
        Catch Exp As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Get_RowID_By_CertificateNo"
        Finally

            Cmd = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()

        End Try

        Return MustReturn
    End Function
    ''' <summary>
    ''' DocLanguage is read by RowID alone. The result is "" for a missing row, a NULL value or a
    ''' failed query.
    ''' </summary>
    Public Function Get_DocLanguage(ByVal RowID_ As Long) As String
        Dim MustReturn As String = ""
        Dim Cn As New SqlClient.SqlConnection(CnString)
        Dim Cmd As New SqlClient.SqlCommand
        Dim QueryStr As String

        Try

            QueryStr = ""
            QueryStr &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            QueryStr &= "SELECT A.DocLanguage " & vbCrLf

            QueryStr &= "FROM SK_CertificateH A" & vbCrLf
            QueryStr &= "WHERE (A.RowID = @RowID)" & vbCrLf

            QueryStr &= "" & vbCrLf

            Cn.Open()
            With Cmd
                .Connection = Cn
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = QueryStr
                With .Parameters
                    .AddWithValue("@RowID", RowID_)
                End With

                MustReturn = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(.ExecuteScalar, "")

            End With


        Catch SQLExp As SqlClient.SqlException
            Err_.ErrDesc = SQLExp.Message
            Err_.ErrNumber = Err.Number & "/" & SQLExp.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Get_DocLanguage"
        Catch Exp As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Get_DocLanguage"
        Finally

            Cmd = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()

        End Try

        Return MustReturn
    End Function
    ''' <summary>
    ''' Returns the stored F-date string as it is, not the derived date column. The result is ""
    ''' when nothing is found.
    ''' </summary>
    Public Function Get_CalibrationFDate(ByVal RowID_ As Long) As String
        Dim MustReturn As String = ""
        Dim Cn As New SqlClient.SqlConnection(CnString)
        Dim Cmd As New SqlClient.SqlCommand
        Dim QueryStr As String

        Try

            QueryStr = ""
            QueryStr &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            QueryStr &= "SELECT A.CalibrationFDate " & vbCrLf

            QueryStr &= "FROM SK_CertificateH A" & vbCrLf
            QueryStr &= "WHERE (A.RowID = @RowID)" & vbCrLf

            QueryStr &= "" & vbCrLf

            Cn.Open()
            With Cmd
                .Connection = Cn
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = QueryStr
                With .Parameters
                    .AddWithValue("@RowID", RowID_)
                End With

                MustReturn = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(.ExecuteScalar, "")

            End With


        Catch SQLExp As SqlClient.SqlException
            Err_.ErrDesc = SQLExp.Message
            Err_.ErrNumber = Err.Number & "/" & SQLExp.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Get_CalibrationFDate"
        Catch Exp As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Get_CalibrationFDate"
        Finally

            Cmd = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()

        End Try

        Return MustReturn
    End Function
    Public Function Get_DueFDate(ByVal RowID_ As Long) As String
        Dim MustReturn As String = ""
        Dim Cn As New SqlClient.SqlConnection(CnString)
        Dim Cmd As New SqlClient.SqlCommand
        Dim QueryStr As String

        Try

            QueryStr = ""
            QueryStr &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            QueryStr &= "SELECT A.DueFDate " & vbCrLf

            QueryStr &= "FROM SK_CertificateH A" & vbCrLf
            QueryStr &= "WHERE (A.RowID = @RowID)" & vbCrLf

            QueryStr &= "" & vbCrLf

            Cn.Open()
            With Cmd
                .Connection = Cn
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = QueryStr
                With .Parameters
                    .AddWithValue("@RowID", RowID_)
                End With

                MustReturn = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(.ExecuteScalar, "")

            End With


        Catch SQLExp As SqlClient.SqlException
            Err_.ErrDesc = SQLExp.Message
            Err_.ErrNumber = Err.Number & "/" & SQLExp.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Get_DueFDate"
        Catch Exp As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Get_DueFDate"
        Finally

            Cmd = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()

        End Try

        Return MustReturn
    End Function
    ''' <summary>
    ''' The item code comes from the linked receipt detail. The result is also "" when the
    ''' certificate has no matching detail row.
    ''' </summary>
    Public Function Get_ItemCode(ByVal RowID_ As Long) As String
        Dim MustReturn As String = ""
        Dim Cn As New SqlClient.SqlConnection(CnString)
        Dim Cmd As New SqlClient.SqlCommand
        Dim QueryStr As String

        Try

            QueryStr = ""
            QueryStr &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            QueryStr &= "SELECT RD.ItemCode " & vbCrLf

            QueryStr &= "FROM SK_CertificateH A" & vbCrLf
            QueryStr &= "LEFT JOIN SK_ReceiptD RD ON A.SK_ReceiptD_ID = RD.RowID" & vbCrLf
            QueryStr &= "WHERE (A.RowID = @RowID)" & vbCrLf

            QueryStr &= "" & vbCrLf

            Cn.Open()
            With Cmd
                .Connection = Cn
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = QueryStr
                With .Parameters
                    .AddWithValue("@RowID", RowID_)
                End With

                MustReturn = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(.ExecuteScalar, "")

            End With


        Catch SQLExp As SqlClient.SqlException
            Err_.ErrDesc = SQLExp.Message
            Err_.ErrNumber = Err.Number & "/" & SQLExp.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Get_ItemCode"
        Catch Exp As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Get_ItemCode"
        Finally

            Cmd = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()

        End Try

        Return MustReturn
    End Function
    Public Function Get_ItemSerial(ByVal RowID_ As Long) As String
        Dim MustReturn As String = ""
        Dim Cn As New SqlClient.SqlConnection(CnString)
        Dim Cmd As New SqlClient.SqlCommand
        Dim QueryStr As String

        Try

            QueryStr = ""
            QueryStr &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            QueryStr &= "SELECT RD.ItemSerial " & vbCrLf

            QueryStr &= "FROM SK_CertificateH A" & vbCrLf
            QueryStr &= "LEFT JOIN SK_ReceiptD RD ON A.SK_ReceiptD_ID = RD.RowID" & vbCrLf
            QueryStr &= "WHERE (A.RowID = @RowID)" & vbCrLf

            QueryStr &= "" & vbCrLf

            Cn.Open()
            With Cmd
                .Connection = Cn
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = QueryStr
                With .Parameters
                    .AddWithValue("@RowID", RowID_)
                End With

                MustReturn = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(.ExecuteScalar, "")

            End With


        Catch SQLExp As SqlClient.SqlException
            Err_.ErrDesc = SQLExp.Message
            Err_.ErrNumber = Err.Number & "/" & SQLExp.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Get_ItemSerial"
        Catch Exp As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Get_ItemSerial"
        Finally

            Cmd = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()

        End Try

        Return MustReturn
    End Function
    ''' <summary>
    ''' Returns False when the row is missing, the value is NULL or the query fails, so callers
    ''' cannot tell "not transferred" from "not found".
    ''' </summary>
    Public Function Get_IsTransfered(ByVal RowID_ As Long) As Boolean
        Dim MustReturn As Boolean = False
        Dim Cn As New SqlClient.SqlConnection(CnString)
        Dim Cmd As New SqlClient.SqlCommand
        Dim QueryStr As String

        Try

            QueryStr = ""
            QueryStr &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            QueryStr &= "SELECT A.IsTransfered " & vbCrLf

            QueryStr &= "FROM SK_CertificateH A" & vbCrLf
            QueryStr &= "WHERE (A.RowID = @RowID)" & vbCrLf

            QueryStr &= "" & vbCrLf

            Cn.Open()
            With Cmd
                .Connection = Cn
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = QueryStr
                With .Parameters
                    .AddWithValue("@RowID", RowID_)
                End With

                MustReturn = WelmeviaLibrary.WelmeviaValidation.Validating.GetBooleanValue(.ExecuteScalar, False)

            End With


        Catch SQLExp As SqlClient.SqlException
            Err_.ErrDesc = SQLExp.Message
            Err_.ErrNumber = Err.Number & "/" & SQLExp.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Get_IsTransfered"
        Catch Exp As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Get_IsTransfered"
        Finally

            Cmd = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()

        End Try

        Return MustReturn
    End Function
    ''' <summary>
    ''' If an exception occurs the result stays 0, the initial value, while an empty result goes
    ''' through GetNumericValue's -1 fallback instead.
    ''' </summary>
    Public Function Get_WaitingForIndex(ByVal RowID_ As Long) As Integer
        Dim MustReturn As Integer = 0
        Dim Cn As New SqlClient.SqlConnection(CnString)
        Dim Cmd As New SqlClient.SqlCommand
        Dim QueryStr As String

        Try

            QueryStr = ""
            QueryStr &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            QueryStr &= "SELECT A.WaitingForIndex" & vbCrLf

            QueryStr &= "FROM SK_CertificateH A" & vbCrLf
            QueryStr &= "WHERE (A.RowID = @RowID)" & vbCrLf

            QueryStr &= "" & vbCrLf

            Cn.Open()
            With Cmd
                .Connection = Cn
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = QueryStr
                With .Parameters
                    .AddWithValue("@RowID", RowID_)
                End With

                MustReturn = System.Convert.ToInt32(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(.ExecuteScalar, -1))

            End With


        Catch SQLExp As SqlClient.SqlException
            Err_.ErrDesc = SQLExp.Message
            Err_.ErrNumber = Err.Number & "/" & SQLExp.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Get_WaitingForIndex"
        Catch Exp As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Get_WaitingForIndex"
        Finally

            Cmd = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()

        End Try

        Return MustReturn
    End Function
    ''' <summary>
    ''' Counts the rows that Select_For_SaleInvoiceD lists, but without its IsActive filter and
    ''' Where_. The two agree only for IsActive.All with an empty Where_. A result of -1 signals a
    ''' failed query.
    ''' </summary>
    Public Function Get_Count_For_SaleInvoiceD() As Integer
        Dim MustReturn As Integer = -1
        Dim Cn As New SqlClient.SqlConnection(CnString)
        Dim Cmd As New SqlClient.SqlCommand
        Dim QueryStr As String

        Try

            QueryStr = ""
            QueryStr &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            QueryStr &= "SELECT COUNT(*) " & vbCrLf

            QueryStr &= "FROM SK_ReceiptD A" & vbCrLf

            QueryStr &= "LEFT JOIN SK_SaleInvoiceD_ReceiptD SIDRD ON A.RowID = SIDRD.SK_ReceiptD_ID" & vbCrLf

            QueryStr &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            QueryStr &= "AND (A.IsTransfered = 'False')" & vbCrLf

            QueryStr &= "AND (ISNULL(A.IsDelivered,'False') = 'False')" & vbCrLf
            QueryStr &= "AND (SIDRD.SK_ReceiptD_ID IS NULL)" & vbCrLf

            QueryStr &= "" & vbCrLf

            Cn.Open()
            With Cmd
                .Connection = Cn
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = QueryStr
                With .Parameters
                    .AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                End With

                MustReturn = System.Convert.ToInt32(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(.ExecuteScalar, -1))

            End With


        Catch SQLExp As SqlClient.SqlException
            Err_.ErrDesc = SQLExp.Message
            Err_.ErrNumber = Err.Number & "/" & SQLExp.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Get_Count_For_SaleInvoiceD"
        Catch Exp As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Get_Count_For_SaleInvoiceD"
        Finally

            Cmd = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()

        End Try

        Return MustReturn
    End Function
    ''' <summary>
    ''' Clears Err_ first so a stale error from an earlier call cannot be shown. The only check is
    ''' that the row still exists. Select_By_RowID rethrows database errors, so this method can
    ''' throw instead of returning False.
    ''' </summary>
    Public Function CanEdit(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
        Dim MustReturn As Boolean = False
        Err_.ClearErr()

        If Select_By_RowID(RowID_).Rows.Count = 0 Then
            Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
        Else
            MustReturn = True
        End If

        If MustReturn = False And IsShowErrMsg_ = True Then
            ' Shows the message set just above, and only when the check failed and the caller
            ' asked for it.
            Err_.MsgErr()
        End If


        Return MustReturn
    End Function
    ''' <summary>
    ''' Same existence check as CanEdit; only the wording of the recorded message differs.
    ''' </summary>
    Public Function CanDelete(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
        Dim MustReturn As Boolean = False
        Err_.ClearErr()

        If Select_By_RowID(RowID_).Rows.Count = 0 Then
            Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
        Else
            MustReturn = True
        End If

        If MustReturn = False And IsShowErrMsg_ = True Then
            Err_.MsgErr()
        End If

        Return MustReturn
    End Function

End Class
End Namespace
