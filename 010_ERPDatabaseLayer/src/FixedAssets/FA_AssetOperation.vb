Imports ERP_Common.PublicVariables
Imports WelmeviaLibrary
Imports System.Data.SqlClient
Imports WelmeviaLibrary.WelmeviaSQL


Namespace FixedAssets
    Public Class FA_AssetOperation

#Region " Class Member Declarations "
        ''' <summary>
        ''' Prefix for Err_.ErrRutine in every catch block of the class. Each handler appends its
        ''' own method name to it, so a logged routine reads like
        ''' "ERP_DatabaseLayer.FixedAssets.FA_AssetOperation.Insert_" and names namespace, class and
        ''' method together. Nothing derives this text from the type, so moving or renaming the
        ''' class means editing this string by hand.
        ''' </summary>
        Private Const ClassFullName_ As String = "ERP_DatabaseLayer.FixedAssets.FA_AssetOperation."

        ''' <summary>
        ''' Table name handed to SQL_Builder by Insert_, Update_, Update_2,
        ''' Update_FA_Fix_AssetStatus_ID, Delete_ and Select_By_RowID. The hand-written queries in
        ''' Select_All, Report_1 and every Get_ reader spell FA_AssetOperation as literal text
        ''' instead. Renaming the table therefore means changing this constant and each of those
        ''' query strings.
        ''' </summary>
        Public Const TableName_ As String = "FA_AssetOperation"

        Public Const RowID As String = "RowID"

        ''' <summary>
        ''' Insert_ fills this column from CurrentCompanyInfo_.RowID rather than from an argument,
        ''' and no update method changes it. Select_All and Report_1 filter on the same
        ''' current-company value. Select_By_RowID, the Get_ readers and the MAX/COUNT readers do
        ''' not filter on it and can return rows of any company.
        ''' </summary>
        Public Const GN_Company_ID As String = "GN_Company_ID"

        ''' <summary>
        ''' Link from the operation to its asset. Only Insert_ sets it; every update method leaves
        ''' it as inserted. Select_All requires a match on it, Report_1 uses it as an optional
        ''' filter, and Get_MAX_RowID, Get_MAX_RowID_Previous and Get_COUNT_RowID group operations
        ''' by it.
        ''' </summary>
        Public Const FA_Asset_ID As String = "FA_Asset_ID"

        ''' <summary>
        ''' Operation type, set only by Insert_ and never changed afterwards. The three nine-branch
        ''' CASE expressions in Select_All and Report_1 switch on it to choose which
        ''' accounting-document join set supplies AC_DocH_ID, AC_DocH_DocNo and
        ''' AC_FinancialYear_ID_N. CanEdit and CanDelete read it back through
        ''' Get_FA_Fix_AssetOperationType_ID to refuse certain types.
        ''' </summary>
        Public Const FA_Fix_AssetOperationType_ID As String = "FA_Fix_AssetOperationType_ID"


        ''' <summary>
        ''' The write methods take DocNo as Object so that a caller's -1 can be replaced with
        ''' DBNull.Value, which stores NULL. Any other value, including 0, is written unchanged. The
        ''' same -1 convention applies to Price1 to Price3 and to the lookup and value columns
        ''' below.
        ''' </summary>
        Public Const DocNo As String = "DocNo"

        ''' <summary>
        ''' ReferenceNo, FDate and FDateEffect are passed as strings with no sentinel check. An
        ''' empty string is therefore stored as an empty string, not as NULL, and the value is
        ''' written exactly as the caller built it.
        ''' </summary>
        Public Const ReferenceNo As String = "ReferenceNo"

        Public Const FDate As String = "FDate"

        Public Const FDateEffect As String = "FDateEffect"

        ''' <summary>
        ''' Price1, Price2 and Price3 share one rule in Insert_, Update_ and Update_2. Exactly -1
        ''' becomes NULL; 0, other negative numbers and positive numbers are stored as given. Price1
        ''' is the only one of the three with a Get_ reader in this class.
        ''' </summary>
        Public Const Price1 As String = "Price1"
        Public Const Price2 As String = "Price2"
        Public Const Price3 As String = "Price3"

        '---------------------------------- Specific_Clause_Is_Begin ------------------------------
        Public Const FA_AssetGroup_ID As String = "FA_AssetGroup_ID"

        ''' <summary>
        ''' Foreign key to FA_AssetGroup. Select_All and Report_1 resolve it through alias AG into
        ''' FA_AssetGroup_ID_C and FA_AssetGroup_ID_N. A caller's -1 stores NULL, and the LEFT JOIN
        ''' then leaves both display columns NULL.
        ''' </summary>
        Public Const FA_AssetPlace_ID As String = "FA_AssetPlace_ID"

        ''' <summary>
        ''' Foreign key to FA_Fix_MethodsOfDepreciation. The queries show its Caption as
        ''' FA_Fix_MethodsOfDepreciation_ID_N. Report_1 can filter on it, and its parameter is an
        ''' Integer, unlike the Long parameters of the other lookup filters.
        ''' </summary>
        Public Const FA_Fix_MethodsOfDepreciation_ID As String = "FA_Fix_MethodsOfDepreciation_ID"

        ''' <summary>
        ''' The clerk is resolved in two hops: FA_AssetClerk AC gives a GN_Person_GN_Fix_PersonType
        ''' row (PFPT_AC), which gives a GN_Person row (P_AC). The code shown as FA_AssetClerk_ID_C
        ''' comes from the person-type link row, not from the clerk row, and the name comes from the
        ''' person row.
        ''' </summary>
        Public Const FA_AssetClerk_ID As String = "FA_AssetClerk_ID"

        ''' <summary>
        ''' A person link that is separate from the clerk. The queries resolve it through PFPT into
        ''' P, producing GN_Person_GN_Fix_PersonType_ID_C and GN_Person_GN_Fix_PersonType_ID_N.
        ''' Report_1 can filter on it directly.
        ''' </summary>
        Public Const GN_Person_GN_Fix_PersonType_ID As String = "GN_Person_GN_Fix_PersonType_ID"

        ''' <summary>
        ''' Callers supply RowCode, but never RowCodeSort. Insert_ and Update_ derive RowCodeSort
        ''' from RowCode_ with GetRowCodeSort(RowCode_, 10) in the same statement, so the two
        ''' columns always change together. Update_2 touches neither column.
        ''' </summary>
        Public Const RowCode As String = "RowCode"

        Public Const RowCodeSort As String = "RowCodeSort"

        Public Const RowName As String = "RowName"

        ''' <summary>
        ''' Stored as the caller's string on the operation row. Report_1 also selects FA.OldPlaque
        ''' from the asset table as FA_Asset_OldPlaque, so a report row carries both this
        ''' operation's value and the asset's current value, and the two can differ.
        ''' </summary>
        Public Const OldPlaque As String = "OldPlaque"

        '----------------- Value_Specific_Clause_Is_Begin -------------------------
        Public Const CostOfTheAsset As String = "CostOfTheAsset"

        ''' <summary>
        ''' Written only by Insert_ and Update_, with -1 turned into NULL. It takes no part in the
        ''' book-value calculation, which uses only cost and accumulated depreciation.
        ''' </summary>
        Public Const AssetResidualValue As String = "AssetResidualValue"

        ''' <summary>
        ''' Written only by Insert_ and Update_, again with -1 turned into NULL. No computation in
        ''' this class reads it; it is stored and read back through Get_DepreciationRate.
        ''' </summary>
        Public Const DepreciationRate As String = "DepreciationRate"

        ''' <summary>
        ''' Written only by Insert_ and Update_. Update_2 accepts an argument with this name but
        ''' uses it only to compute BookValueOfAsset, so after Update_2 this column keeps whatever
        ''' value it held before.
        ''' </summary>
        Public Const AccumulatedDepreciation As String = "AccumulatedDepreciation"

        ''' <summary>
        ''' No caller supplies this column; the write methods compute it. With cost 1000 and
        ''' accumulated depreciation 250 the stored value is 750. With accumulated depreciation -1
        ''' it is 1000. With cost -1 it is NULL whatever the accumulated figure is.
        ''' </summary>
        Public Const BookValueOfAsset As String = "BookValueOfAsset"

        '----------------- Value_Specific_Clause_Is_End -------------------------
        Public Const FA_Fix_AssetStatus_ID As String = "FA_Fix_AssetStatus_ID"
        '-------------------------------------- Specific_Clause_Is_End ----------------------------

        Public Const IsActive As String = "IsActive"

        Public Const RowDesc As String = "RowDesc"

        '---------------------------------System_Created_Fields------------------------------------
        Public Const InsertedBy As String = "InsertedBy"

        ''' <summary>
        ''' Update_ and Update_2 set this from CurrentUserInfo_.RowID. Update_FA_Fix_AssetStatus_ID
        ''' and Delete_ do not stamp a user. Select_All and Report_1 turn it into a name through
        ''' SC_UserInfo alias U2, returned as UpdatedBy_N.
        ''' </summary>
        Public Const UpdatedBy As String = "UpdatedBy"

        ''' <summary>
        ''' Insert_ fills this from FarsiDate.strFarsiDate on the client at call time, and
        ''' FTimeInsert from Common.Common.MyFormatTime. Both reflect the application machine's
        ''' clock, not the database server's.
        ''' </summary>
        Public Const FDateInsert As String = "FDateInsert"

        Public Const FDateUpdate As String = "FDateUpdate"

        ''' <summary>
        ''' Together with FDateInsert, this is written only once, by Insert_. No update method
        ''' changes either column, so they keep the creation stamp.
        ''' </summary>
        Public Const FTimeInsert As String = "FTimeInsert"

        Public Const FTimeUpdate As String = "FTimeUpdate"

        ''' <summary>
        ''' None of this class's write methods assign this column. Only its update counterpart gets
        ''' a value, through the GETDATE() text in Update_ and Update_2.
        ''' </summary>
        Public Const InsertServerDateTime As String = "InsertServerDateTime"

        ''' <summary>
        ''' Update_ and Update_2 pass GETDATE() text for this column, so it holds the database
        ''' server's time. FDateUpdate and FTimeUpdate come from client-side helpers, so the two
        ''' stamps of one update can disagree if the clocks differ.
        ''' </summary>
        Public Const UpdateServerDateTime As String = "UpdateServerDateTime"

        ''' <summary>
        ''' Update_ and Update_2 increase this column by one on each call through the
        ''' "(RowUpdateVersion + 1)" expression, which works from the stored value. Insert_ does not
        ''' set it, and Update_FA_Fix_AssetStatus_ID does not raise it.
        ''' </summary>
        Public Const RowUpdateVersion As String = "RowUpdateVersion"

        '-------------Select_Specific_Clause_Is_Begin---------------
        Public Const UniqueIdentifierValue As String = "UniqueIdentifierValue"

        '-------------Select_Specific_Clause_Is_End-----------------
#End Region

#Region " Class Member Declarations For Transaction And Connection "

        ''' <summary>
        ''' Attached to every command run by Insert_, Update_, Update_2,
        ''' Update_FA_Fix_AssetStatus_ID and Delete_. If the connection has a pending transaction,
        ''' this must be that transaction, because ADO.NET rejects a command on such a connection
        ''' when its Transaction is unset or different. If there is no pending transaction, Nothing
        ''' lets each statement commit on its own.
        ''' </summary>
        Private Transaction_ As SqlTransaction

        ''' <summary>
        ''' Used only by the five write methods, which never open or close it. The caller must open
        ''' it first and owns its lifetime. The read methods ignore it and open their own connection
        ''' from CnString, so their reads run outside any transaction held here.
        ''' </summary>
        Private Connection_ As SqlConnection

        ''' <summary>
        ''' Lets a caller that used the parameterless constructor attach a transaction later. It
        ''' must be set before a write method runs, because each of them copies the value onto its
        ''' command just before executing.
        ''' </summary>
        Public Property Transaction() As SqlTransaction
            Get
                Return Transaction_
            End Get
            Set(ByVal Value As SqlTransaction)
                Transaction_ = Value
            End Set
        End Property

        ''' <summary>
        ''' Same role as Transaction for the connection. A write method called while this is Nothing
        ''' fails at ExecuteNonQuery; that exception is caught, recorded in Err_, and the method
        ''' returns False.
        ''' </summary>
        Public Property Connection() As SqlConnection
            Get
                Return Connection_
            End Get
            Set(ByVal Value As SqlConnection)
                Connection_ = Value
            End Set
        End Property

        ''' <summary>
        ''' Binds the object to a caller-owned connection and transaction for the write methods.
        ''' Neither argument is checked here; a Nothing value only surfaces when a command executes,
        ''' and then it becomes a False result with Err_ filled.
        ''' </summary>
        Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
            Transaction_ = _Transaction
            Connection_ = _Connection
        End Sub

        ''' <summary>
        ''' Enough for Select_By_RowID, Select_All, Report_1, the Get_ readers, CanEdit and
        ''' CanDelete, which all open their own connection. The write methods still need Connection,
        ''' and usually Transaction, set through the properties before they are called.
        ''' </summary>
        Public Sub New()

        End Sub

#End Region

#Region " Insert,Update,Delete,CanEdit And CanDelete "

        ''' <summary>
        ''' Adds one operation row and returns True once the INSERT runs; any exception gives False
        ''' with the details in Err_. The Object parameters use -1 to mean NULL. FA_Asset_ID_ and
        ''' FA_Fix_AssetOperationType_ID_ are typed numbers with no sentinel, so -1 there is stored
        ''' as -1. IsActive and FA_Fix_AssetStatus_ID are not in the column list, so their values
        ''' come from the table definition.
        ''' </summary>
        Public Function Insert_(ByVal FA_Asset_ID_ As Long, ByVal FA_Fix_AssetOperationType_ID_ As Integer, _
         ByVal DocNo_ As Object, ByVal ReferenceNo_ As String, ByVal FDate_ As String, ByVal FDateEffect_ As String, ByVal Price1_ As Object, ByVal Price2_ As Object, ByVal Price3_ As Object, _
         ByVal FA_AssetGroup_ID_ As Object, ByVal FA_AssetPlace_ID_ As Object, ByVal FA_Fix_MethodsOfDepreciation_ID_ As Object, _
         ByVal FA_AssetClerk_ID_ As Object, ByVal GN_Person_GN_Fix_PersonType_ID_ As Object, _
         ByVal RowCode_ As String, ByVal RowName_ As String, ByVal OldPlaque_ As String, _
         ByVal CostOfTheAsset_ As Object, ByVal AssetResidualValue_ As Object, ByVal DepreciationRate_ As Object, ByVal AccumulatedDepreciation_ As Object, _
         ByVal RowDesc_ As String, ByVal UniqueIdentifierValue_ As String) As Boolean

            ' The result is preset to False so that every path through a catch block returns
            ' False. Only reaching the line after ExecuteNonQuery sets True.
            Insert_ = False

            ' This first SqlCommand is replaced by the builder's command further down. The Finally
            ' block disposes whichever command the variable holds when it runs: this one if an
            ' exception happens before the build, the built one otherwise.
            Dim objDbCommand_ = New SqlCommand

            Try
                ' The book value starts as DBNull.Value, so every case not handled below leaves
                ' the column NULL. These comparisons are late-bound on Object arguments, so a
                ' non-numeric value such as a text string raises an exception that ends in the
                ' generic catch.
                Dim BookValueOfAsset_ As Object = DBNull.Value
                ' This calculation must run before the -1 to DBNull.Value replacements below. Once
                ' they have run, CostOfTheAsset_ and AccumulatedDepreciation_ no longer hold the
                ' caller's numbers.
                If CostOfTheAsset_ > -1 Then
                    ' Cost 1000 and accumulated 250 gives 750. Cost 1000 and accumulated -1 takes
                    ' the ElseIf branch and gives 1000. An accumulated figure such as -5 matches
                    ' neither branch, so the book value stays NULL.
                    If AccumulatedDepreciation_ > -1 Then
                        BookValueOfAsset_ = CostOfTheAsset_ - AccumulatedDepreciation_
                    ElseIf AccumulatedDepreciation_ = -1 Then
                        BookValueOfAsset_ = CostOfTheAsset_
                    End If
                End If


                ' Each of these checks replaces exactly -1 with DBNull.Value so the builder binds
                ' NULL. A value of 0 is kept as a real value, and Nothing is not converted here.
                If FA_AssetGroup_ID_ = -1 Then
                    FA_AssetGroup_ID_ = DBNull.Value
                End If

                If FA_AssetPlace_ID_ = -1 Then
                    FA_AssetPlace_ID_ = DBNull.Value
                End If

                If FA_Fix_MethodsOfDepreciation_ID_ = -1 Then
                    FA_Fix_MethodsOfDepreciation_ID_ = DBNull.Value
                End If

                If FA_AssetClerk_ID_ = -1 Then
                    FA_AssetClerk_ID_ = DBNull.Value
                End If

                If GN_Person_GN_Fix_PersonType_ID_ = -1 Then
                    GN_Person_GN_Fix_PersonType_ID_ = DBNull.Value
                End If

                ' DocNo follows the same rule: only -1 becomes NULL, and any other number,
                ' including 0, is stored.
                If DocNo_ = -1 Then
                    DocNo_ = DBNull.Value
                End If

                If Price1_ = -1 Then
                    Price1_ = DBNull.Value
                End If

                If Price2_ = -1 Then
                    Price2_ = DBNull.Value
                End If
                If Price3_ = -1 Then
                    Price3_ = DBNull.Value
                End If
                '-------------------------------
                If CostOfTheAsset_ = -1 Then
                    CostOfTheAsset_ = DBNull.Value
                End If

                If AssetResidualValue_ = -1 Then
                    AssetResidualValue_ = DBNull.Value
                End If

                If DepreciationRate_ = -1 Then
                    DepreciationRate_ = DBNull.Value
                End If

                ' Accumulated depreciation is converted last of the value columns. The book value
                ' above has already read its numeric value, which is why the order of these two
                ' steps must be kept.
                If AccumulatedDepreciation_ = -1 Then
                    AccumulatedDepreciation_ = DBNull.Value
                End If

                '----------------------------------
                Dim GN_Company_ID_ As Integer = CurrentCompanyInfo_.RowID

                ' The company and user come from the shared CurrentCompanyInfo_ and
                ' CurrentUserInfo_ objects, not from arguments. They must therefore be set before
                ' Insert_ is called, and every row a session inserts carries that session's
                ' company and user.
                Dim InsertedBy_ As Integer = CurrentUserInfo_.RowID

                ' The creation date and time are computed once per call, on the client, and
                ' written as strings together with InsertedBy.
                Dim FDateInsert_ As String = FarsiDate.strFarsiDate

                Dim FTimeInsert_ As String = Common.Common.MyFormatTime


                ' RowCodeSort is derived here from RowCode_ with the fixed argument 10, so callers
                ' never supply it and the two columns cannot drift apart on insert.
                Dim RowCodeSort_ As String = ERP_Common.Common.Common.GetRowCodeSort(RowCode_, 10)

                ' The column-name array and the value array line up entry by entry, 29 in each.
                ' Adding or removing a column means changing both arrays at the same position; any
                ' misalignment shifts every later value into the wrong column.
                objDbCommand_ = SQL_Builder.Build_Insert_Command(TableName_, _
                                                             New Object() {GN_Company_ID, _
                                                                             FA_AssetGroup_ID, _
                                                                             FA_AssetPlace_ID, _
                                                                              FA_Fix_MethodsOfDepreciation_ID, _
                                                                              FA_AssetClerk_ID, _
                                                                             FA_Asset_ID, _
                                                                             GN_Person_GN_Fix_PersonType_ID, _
                                                                             RowCode, _
                                                                             RowName, _
                                                                             OldPlaque, _
                                                                             CostOfTheAsset, _
                                                                            AssetResidualValue, _
                                                                             DepreciationRate, _
                                                                             AccumulatedDepreciation, _
                                                                             RowCodeSort, _
                                                                             FA_Fix_AssetOperationType_ID, _
                                                                             DocNo, _
                                                                             ReferenceNo, _
                                                                             FDate, _
                                                                             FDateEffect, _
                                                                             Price1, Price2, Price3, _
                                                                              BookValueOfAsset, _
                                                                             RowDesc, _
                                                                             UniqueIdentifierValue, _
                                                                             InsertedBy, _
                                                                             FDateInsert, _
                                                                             FTimeInsert}, _
                                                             New Object() {GN_Company_ID_, _
                                                              FA_AssetGroup_ID_, _
                                                                             FA_AssetPlace_ID_, _
                                                                             FA_Fix_MethodsOfDepreciation_ID_, _
                                                                             FA_AssetClerk_ID_, _
                                                                             FA_Asset_ID_, _
                                                                             GN_Person_GN_Fix_PersonType_ID_, _
                                                                             RowCode_, _
                                                                             RowName_, _
                                                                             OldPlaque_, _
                                                                             CostOfTheAsset_, _
                                                                             AssetResidualValue_, _
                                                                             DepreciationRate_, _
                                                                             AccumulatedDepreciation_, _
                                                                             RowCodeSort_, _
                                                                             FA_Fix_AssetOperationType_ID_, _
                                                                             DocNo_, _
                                                                             ReferenceNo_, _
                                                                             FDate_, _
                                                                             FDateEffect_, _
                                                                             Price1_, Price2_, Price3_, _
                                                                             BookValueOfAsset_, _
                                                                             RowDesc_, _
                                                                             UniqueIdentifierValue_, _
                                                                             InsertedBy_, _
                                                                             FDateInsert_, _
                                                                             FTimeInsert_}
                                                                             )

                ' The built command has its connection and transaction attached only here, after
                ' the builder returns. Connection_ must already be open when ExecuteNonQuery runs.
                objDbCommand_.Connection = Connection_
                objDbCommand_.Transaction = Transaction_
                ' The affected-row count returned by ExecuteNonQuery is ignored. True means the
                ' statement ran without an exception.
                objDbCommand_.ExecuteNonQuery()
                Insert_ = True

            Catch objException_ As SqlException
                ' For database errors, ErrNumber joins VB's Err.Number and the exception's
                ' ErrorCode with "/". Inside a VB Catch block the Err object reflects the caught
                ' exception, which is why Err.Number is meaningful here.
                Err_.ErrDesc = objException_.Message
                Err_.ErrNumber = Err.Number & "/" & objException_.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Insert_"

            Catch objException_ As Exception
                ' Any other exception, for example a late-bound comparison on a non-numeric
                ' argument or an unset connection, is recorded through Err.Description and
                ' Err.Number. Nothing is rethrown, so callers must test the Boolean result and
                ' read Err_.
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Insert_"

            Finally
                ' Disposal runs on success and on failure alike. It releases only the command;
                ' Connection_ and Transaction_ belong to the caller and stay open.
                objDbCommand_.Dispose()

            End Try

        End Function

        ''' <summary>
        ''' Rewrites almost every editable column of the row selected by RowID_, with the same -1 to
        ''' NULL rules as Insert_. FA_Asset_ID, the operation type, GN_Company_ID,
        ''' UniqueIdentifierValue, IsActive, the status and the insert stamps are not in its column
        ''' list and keep their values. It returns True even when RowID_ matches no row.
        ''' </summary>
        Public Function Update_(ByVal RowID_ As Long, ByVal FA_AssetGroup_ID_ As Object, ByVal FA_AssetPlace_ID_ As Object, _
            ByVal FA_Fix_MethodsOfDepreciation_ID_ As Object, _
            ByVal FA_AssetClerk_ID_ As Object, ByVal GN_Person_GN_Fix_PersonType_ID_ As Object, _
            ByVal RowCode_ As String, ByVal RowName_ As String, ByVal OldPlaque_ As String, _
            ByVal CostOfTheAsset_ As Object, ByVal AssetResidualValue_ As Object, ByVal DepreciationRate_ As Object, ByVal AccumulatedDepreciation_ As Object, _
            ByVal FDate_ As String, ByVal FDateEffect_ As String, ByVal DocNo_ As Object, ByVal ReferenceNo_ As String, ByVal Price1_ As Object, ByVal Price2_ As Object, ByVal Price3_ As Object, _
            ByVal RowDesc_ As String) As Boolean

            ' Preset to False so that every exception path reports failure; only the line after
            ' ExecuteNonQuery changes it to True.
            Update_ = False

            Dim objDbCommand_ = New SqlCommand

            Try

                ' The same book-value rule as Insert_. Cost 500 with accumulated 500 gives 0, and
                ' cost -1 with accumulated 200 gives NULL. It must run before the conversions
                ' below turn -1 into DBNull.Value.
                Dim BookValueOfAsset_ As Object = DBNull.Value
                If CostOfTheAsset_ > -1 Then
                    If AccumulatedDepreciation_ > -1 Then
                        BookValueOfAsset_ = CostOfTheAsset_ - AccumulatedDepreciation_
                    ElseIf AccumulatedDepreciation_ = -1 Then
                        BookValueOfAsset_ = CostOfTheAsset_
                    End If
                End If


                ' The lookup keys each turn exactly -1 into NULL. An update that passes -1
                ' therefore clears the reference on the row rather than leaving the old value in
                ' place.
                If FA_AssetGroup_ID_ = -1 Then
                    FA_AssetGroup_ID_ = DBNull.Value
                End If

                If FA_AssetPlace_ID_ = -1 Then
                    FA_AssetPlace_ID_ = DBNull.Value
                End If

                If FA_Fix_MethodsOfDepreciation_ID_ = -1 Then
                    FA_Fix_MethodsOfDepreciation_ID_ = DBNull.Value
                End If

                If FA_AssetClerk_ID_ = -1 Then
                    FA_AssetClerk_ID_ = DBNull.Value
                End If

                If GN_Person_GN_Fix_PersonType_ID_ = -1 Then
                    GN_Person_GN_Fix_PersonType_ID_ = DBNull.Value
                End If

                If DocNo_ = -1 Then
                    DocNo_ = DBNull.Value
                End If

                If Price1_ = -1 Then
                    Price1_ = DBNull.Value
                End If

                If Price2_ = -1 Then
                    Price2_ = DBNull.Value
                End If
                If Price3_ = -1 Then
                    Price3_ = DBNull.Value
                End If
                '-------------------------------
                If CostOfTheAsset_ = -1 Then
                    CostOfTheAsset_ = DBNull.Value
                End If

                If AssetResidualValue_ = -1 Then
                    AssetResidualValue_ = DBNull.Value
                End If

                If DepreciationRate_ = -1 Then
                    DepreciationRate_ = DBNull.Value
                End If

                ' Converted only after the book value above has used it as a number. Reordering
                ' these steps would make the calculation see DBNull.Value instead of the caller's
                ' figure.
                If AccumulatedDepreciation_ = -1 Then
                    AccumulatedDepreciation_ = DBNull.Value
                End If

                '----------------------------------

                Dim UpdatedBy_ As Integer = CurrentUserInfo_.RowID

                ' The update date and time come from the same client-side helpers as the insert
                ' stamps, so they follow the application machine's clock.
                Dim FDateUpdate_ As String = FarsiDate.strFarsiDate

                Dim FTimeUpdate_ As String = Common.Common.MyFormatTime


                ' The text after the <<Sql_Keyword>> prefix is the SQL expression GETDATE(), so
                ' this column gets the server's time rather than a client value.
                Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "

                ' The text after the <<Sql_Keyword>> prefix is an expression over the stored
                ' column, so the version rises by exactly one for each Update_ call, whatever
                ' value the caller last read.
                Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

                ' Recomputed because RowCode_ may change in this call. Keeping RowCodeSort in the
                ' same UPDATE keeps it in step with the new code.
                Dim RowCodeSort_ As String = ERP_Common.Common.Common.GetRowCodeSort(RowCode_, 10)

                ' There are 27 column names and 27 values, paired by position. The WHERE text
                ' names @RowID, which is not in either array, so the parameter is added separately
                ' after the command is built.
                objDbCommand_ = SQL_Builder.Build_Update_Command(TableName_, _
                                                                New Object() {FA_AssetGroup_ID, _
                                                                              FA_AssetPlace_ID, _
                                                                              FA_Fix_MethodsOfDepreciation_ID, _
                                                                              FA_AssetClerk_ID, _
                                                                               GN_Person_GN_Fix_PersonType_ID, _
                                                                              RowCode, _
                                                                              RowName, _
                                                                              OldPlaque, _
                                                                              CostOfTheAsset, _
                                                                            AssetResidualValue, _
                                                                             DepreciationRate, _
                                                                             AccumulatedDepreciation, _
                                                                             RowCodeSort, _
                                                                              FDate, _
                                                                              FDateEffect, _
                                                                              DocNo, _
                                                                              ReferenceNo, _
                                                                             Price1, Price2, Price3, _
                                                                              BookValueOfAsset, _
                                                                              RowDesc, _
                                                                              UpdatedBy, _
                                                                              FDateUpdate, _
                                                                              FTimeUpdate, _
                                                                              UpdateServerDateTime, _
                                                                              RowUpdateVersion}, _
                                                                New Object() {FA_AssetGroup_ID_, _
                                                                              FA_AssetPlace_ID_, _
                                                                              FA_Fix_MethodsOfDepreciation_ID_, _
                                                                              FA_AssetClerk_ID_, _
                                                                               GN_Person_GN_Fix_PersonType_ID_, _
                                                                              RowCode_, _
                                                                              RowName_, _
                                                                              OldPlaque_, _
                                                                              CostOfTheAsset_, _
                                                                            AssetResidualValue_, _
                                                                             DepreciationRate_, _
                                                                             AccumulatedDepreciation_, _
                                                                             RowCodeSort_, _
                                                                              FDate_, _
                                                                              FDateEffect_, _
                                                                              DocNo_, _
                                                                              ReferenceNo_, _
                                                                              Price1_, Price2_, Price3_, _
                                                                              BookValueOfAsset_, _
                                                                              RowDesc_, _
                                                                              UpdatedBy_, _
                                                                              FDateUpdate_, _
                                                                              FTimeUpdate_, _
                                                                              UpdateServerDateTime_, _
                                                                              RowUpdateVersion_ _
                                                                              }, _
                                                                "(RowID = @RowID)")

                objDbCommand_.Connection = Connection_
                objDbCommand_.Transaction = Transaction_
                ' @RowID is added to the command returned by the builder. If this name and the one
                ' in the "(RowID = @RowID)" text ever differ, execution fails, the error is
                ' caught, and the method returns False.
                objDbCommand_.Parameters.AddWithValue("@RowID", RowID_)
                objDbCommand_.ExecuteNonQuery()
                Update_ = True

            Catch objException_ As SqlException
                ' Records database errors the same way Insert_ does, with the method name Update_
                ' in ErrRutine. Nothing is rethrown.
                Err_.ErrDesc = objException_.Message
                Err_.ErrNumber = Err.Number & "/" & objException_.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Update_"

            Catch objException_ As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Update_"

            Finally
                objDbCommand_.Dispose()

            End Try

        End Function

        ''' <summary>
        ''' A narrower update of the row selected by RowID_. It writes cost, the two dates, DocNo,
        ''' ReferenceNo, the three prices, the book value, RowDesc and the audit fields. The
        ''' lookups, RowCode, RowCodeSort, residual value, rate and the AccumulatedDepreciation
        ''' column are left as stored.
        ''' </summary>
        Public Function Update_2(ByVal RowID_ As Long, ByVal CostOfTheAsset_ As Object, ByVal FDate_ As String, ByVal FDateEffect_ As String, ByVal DocNo_ As Object, ByVal ReferenceNo_ As String, ByVal Price1_ As Object, ByVal Price2_ As Object, ByVal Price3_ As Object, _
             ByVal AccumulatedDepreciation_ As Object, ByVal RowDesc_ As String) As Boolean

            Update_2 = False

            Dim objDbCommand_ = New SqlCommand

            Try
                ' AccumulatedDepreciation_ is used only here. Cost 1200 with 300 stores a book
                ' value of 900, whatever the AccumulatedDepreciation column holds, because this
                ' method never writes that column.
                Dim BookValueOfAsset_ As Object = DBNull.Value
                If CostOfTheAsset_ > -1 Then
                    If AccumulatedDepreciation_ > -1 Then
                        BookValueOfAsset_ = CostOfTheAsset_ - AccumulatedDepreciation_
                    ElseIf AccumulatedDepreciation_ = -1 Then
                        BookValueOfAsset_ = CostOfTheAsset_
                    End If
                End If


                ' Only DocNo, the prices and the cost go through -1 to NULL conversion.
                ' AccumulatedDepreciation_ needs none because it is never written.
                If DocNo_ = -1 Then
                    DocNo_ = DBNull.Value
                End If

                If Price1_ = -1 Then
                    Price1_ = DBNull.Value
                End If

                If Price2_ = -1 Then
                    Price2_ = DBNull.Value
                End If
                If Price3_ = -1 Then
                    Price3_ = DBNull.Value
                End If
                '-------------------------------
                If CostOfTheAsset_ = -1 Then
                    CostOfTheAsset_ = DBNull.Value
                End If


                '----------------------------------

                Dim UpdatedBy_ As Integer = CurrentUserInfo_.RowID

                ' Client-side update stamps, paired with the server-side GETDATE() expression and
                ' the version increment below, as in Update_.
                Dim FDateUpdate_ As String = FarsiDate.strFarsiDate

                Dim FTimeUpdate_ As String = Common.Common.MyFormatTime


                Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "

                Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "


                ' There are 15 column names and 15 values, paired by position. As in Update_,
                ' @RowID from the WHERE text is bound after the command is built.
                objDbCommand_ = SQL_Builder.Build_Update_Command(TableName_, _
                                                                New Object() {CostOfTheAsset, FDate, FDateEffect, DocNo, ReferenceNo, _
                                                                              Price1, Price2, Price3, _
                                                                              BookValueOfAsset, _
                                                                              RowDesc, _
                                                                              UpdatedBy, _
                                                                              FDateUpdate, _
                                                                              FTimeUpdate, _
                                                                              UpdateServerDateTime, _
                                                                              RowUpdateVersion}, _
                                                                New Object() {CostOfTheAsset_, FDate_, FDateEffect_, DocNo_, ReferenceNo_, _
                                                                              Price1_, Price2_, Price3_, _
                                                                              BookValueOfAsset_, _
                                                                              RowDesc_, _
                                                                              UpdatedBy_, _
                                                                              FDateUpdate_, _
                                                                              FTimeUpdate_, _
                                                                              UpdateServerDateTime_, _
                                                                              RowUpdateVersion_ _
                                                                              }, _
                                                                "(RowID = @RowID)")

                objDbCommand_.Connection = Connection_
                objDbCommand_.Transaction = Transaction_
                ' Binds the RowID_ argument to the @RowID named in the builder's WHERE text, so
                ' only that row is changed.
                objDbCommand_.Parameters.AddWithValue("@RowID", RowID_)
                objDbCommand_.ExecuteNonQuery()
                Update_2 = True

            Catch objException_ As SqlException
                Err_.ErrDesc = objException_.Message
                Err_.ErrNumber = Err.Number & "/" & objException_.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Update_2"

            Catch objException_ As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Update_2"

            Finally
                objDbCommand_.Dispose()

            End Try

        End Function

        ''' <summary>
        ''' The only method in this class that writes FA_Fix_AssetStatus_ID. It changes that one
        ''' column, records no user or time, and does not raise RowUpdateVersion. It runs on the
        ''' caller's connection and transaction like the other writes.
        ''' </summary>
        Public Function Update_FA_Fix_AssetStatus_ID(ByVal RowID_ As Long, ByVal FA_Fix_AssetStatus_ID_ As ERP_Common.Enums.FA_Fix_AssetStatus) As Boolean

            Update_FA_Fix_AssetStatus_ID = False

            Dim objDbCommand_ = New SqlCommand

            Try

                ' One-element name and value arrays: the enum value is handed to the builder as it
                ' is, and @RowID is added after the build.
                objDbCommand_ = SQL_Builder.Build_Update_Command(TableName_, _
                                                                New Object() {FA_Fix_AssetStatus_ID}, _
                                                                New Object() {FA_Fix_AssetStatus_ID_}, _
                                                                "(RowID = @RowID)")

                objDbCommand_.Connection = Connection_
                objDbCommand_.Transaction = Transaction_
                objDbCommand_.Parameters.AddWithValue("@RowID", RowID_)
                objDbCommand_.ExecuteNonQuery()
                ' True means the UPDATE ran. A RowID_ that matches no row still returns True,
                ' because the affected-row count is not checked.
                Update_FA_Fix_AssetStatus_ID = True

            Catch objException_ As SqlException
                Err_.ErrDesc = objException_.Message
                Err_.ErrNumber = Err.Number & "/" & objException_.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Update_FA_Fix_AssetStatus_ID"

            Catch objException_ As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Update_FA_Fix_AssetStatus_ID"

            Finally
                objDbCommand_.Dispose()

            End Try

        End Function

        ''' <summary>
        ''' Removes the row whose RowID equals RowID_. It runs no CanDelete check itself, so the
        ''' last-operation and type rules apply only when a caller calls CanDelete first.
        ''' </summary>
        Public Function Delete_(ByVal RowID_ As Long) As Boolean

            Delete_ = False

            Dim objDbCommand_ = New SqlCommand

            Try
                ' The key column and its value go to the builder as arrays, so no @RowID is added
                ' by hand here, unlike the update methods.
                objDbCommand_ = SQL_Builder.Build_Delete_Command(TableName_, New Object() {RowID}, New Object() {RowID_})

                objDbCommand_.Connection = Connection_
                objDbCommand_.Transaction = Transaction_
                objDbCommand_.ExecuteNonQuery()
                ' Set once ExecuteNonQuery returns, even when no row matched, so True does not
                ' prove that a row was deleted.
                Delete_ = True

            Catch objException_ As SqlException
                Err_.ErrDesc = objException_.Message
                Err_.ErrNumber = Err.Number & "/" & objException_.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Delete_"

            Catch objException_ As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Delete_"

            Finally
                objDbCommand_.Dispose()

            End Try

        End Function

        ''' <summary>
        ''' Reads one row by RowID on a new connection built from CnString, outside any caller
        ''' transaction and with no company filter. Unlike the write methods, it rethrows after
        ''' recording the error in Err_. CanEdit and CanDelete treat an empty result as "not found".
        ''' </summary>
        Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable

            Dim objDataSet_ As New DataSet
            Dim objDbDataAdapter_ As New SqlDataAdapter

            ' A fresh connection is opened for every call and closed in Finally, so this method
            ' never depends on Connection_ being set.
            Dim objSqlConnection_ As New SqlConnection(CnString)
            Dim objDbCommand_ As New SqlCommand

            Try
                objSqlConnection_.Open()
                objDbCommand_ = SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
                objDbCommand_.Connection = objSqlConnection_
                ' The builder's WHERE text names @RowID, and the value is bound here once the
                ' command has been returned.
                objDbCommand_.Parameters.AddWithValue("@RowID", RowID_)
                objDbDataAdapter_.SelectCommand = objDbCommand_
                objDbDataAdapter_.Fill(objDataSet_)

            Catch objException_ As SqlException
                Err_.ErrDesc = objException_.Message
                Err_.ErrNumber = Err.Number & "/" & objException_.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
                ' The error is rethrown after Err_ is filled, so callers, including CanEdit and
                ' CanDelete, receive the exception and the Return line below is skipped.
                Throw

            Catch objException_ As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
                Throw

            Finally
                objDbCommand_.Dispose()
                objDbDataAdapter_.Dispose()
                ' The connection is closed only if it actually opened. If Open() itself failed,
                ' its state is not Open and Close is skipped.
                If objSqlConnection_.State = ConnectionState.Open Then
                    objSqlConnection_.Close()
                End If

            End Try

            ' Fill adds a table for the result set even when no row matches, so a missing RowID
            ' gives an empty table here, not an exception.
            Return objDataSet_.Tables(0)

        End Function


#End Region

#Region " Select All "

        '---------------------------------------Select_All_Function_Is_Begin--------------------------------------------1
        Public Function Select_All(ByVal IsActive_ As ERP_Common.Enums.IsActive, _
        ByVal FA_Asset_ID_ As Long, ByVal Where_ As String) As DataTable

            ' Select_All lists one asset's operations for the current company. It adds lookup
            ' codes and captions, user names, and the accounting document ID, number and
            ' financial-year name from whichever of nine join sets matches the row's type. The
            ' inner query is wrapped so that Where_ can filter on those computed aliases, and rows
            ' are returned in ascending RowID order.
            Dim objDataSet_ As New DataSet
            Dim objDbDataAdapter_ As New SqlDataAdapter

            Dim objSqlConnection_ As New SqlConnection(CnString)
            Dim objDbCommand_ As New SqlCommand

            Try

                ' Active adds IsActive=1 and NotActive adds IsActive=0. All, and any enum value
                ' not listed, leaves the text empty, so no activity condition is applied.
                Dim IsActives_ As String = ""
                Select Case IsActive_
                    Case ERP_Common.Enums.IsActive.All
                        IsActives_ = ""
                    Case ERP_Common.Enums.IsActive.Active
                        IsActives_ = "and (A.IsActive=1)"
                    Case ERP_Common.Enums.IsActive.NotActive
                        IsActives_ = "and (A.IsActive=0)"
                End Select

                ' The inner query is assembled as text with line breaks. A.* keeps every table
                ' column under its own name; added columns use the suffix _C for codes and _N for
                ' names or captions.
                Dim Sql_Select = ""
                Sql_Select &= "SELECT A.*" & vbCrLf
                ' The captions of the type, the depreciation method and the status come from their
                ' lookup tables through LEFT JOINs, so a row whose key is NULL still appears, with
                ' the caption NULL.
                Sql_Select &= ",FAOT.Caption AS FA_Fix_AssetOperationType_ID_N" & vbCrLf
                Sql_Select &= ",AG.RowCode AS FA_AssetGroup_ID_C" & vbCrLf
                Sql_Select &= ",AG.RowName AS FA_AssetGroup_ID_N" & vbCrLf
                Sql_Select &= ",AP.RowCode AS FA_AssetPlace_ID_C" & vbCrLf
                Sql_Select &= ",AP.RowName AS FA_AssetPlace_ID_N" & vbCrLf
                Sql_Select &= ",FMOD.Caption AS FA_Fix_MethodsOfDepreciation_ID_N" & vbCrLf
                'FA_Fix_AssetStatus_ID------------------
                Sql_Select &= ",FAS.Caption AS FA_Fix_AssetStatus_ID_N" & vbCrLf
                'FA_AssetClerk_ID--------------------------------------
                Sql_Select &= ",PFPT_AC.RowCode AS FA_AssetClerk_ID_C" & vbCrLf
                ' The clerk's name comes from the person row P_AC, while its code, on the line
                ' above, comes from the person-type link row PFPT_AC. Both hang off the
                ' FA_AssetClerk join.
                Sql_Select &= ",P_AC.RowName AS FA_AssetClerk_ID_N" & vbCrLf
                Sql_Select &= ",PFPT.RowCode AS GN_Person_GN_Fix_PersonType_ID_C" & vbCrLf
                Sql_Select &= ",P.RowName AS GN_Person_GN_Fix_PersonType_ID_N" & vbCrLf

                'AC_DocH_ID
                '--------------------------
                Sql_Select &= ",CASE " & vbCrLf

                ' Each WHEN writes the enum member's integer value into the SQL as a literal.
                ' Renumbering the enum therefore changes this query as well. A type that matches
                ' none of the nine WHENs yields NULL.
                Sql_Select &= vbTab & "WHEN A.FA_Fix_AssetOperationType_ID = " & CType(ERP_Common.Enums.FA_Fix_AssetOperationType.ثبت_اولیه_دارایی, Integer) & " THEN DD1.AC_DocH_ID" & vbCrLf
                '-----------------------------------------------------------------------------------
                Sql_Select &= vbTab & "WHEN A.FA_Fix_AssetOperationType_ID = " & CType(ERP_Common.Enums.FA_Fix_AssetOperationType.کم_یا_زیاد_کردن_ارزش_دارایی, Integer) & " THEN DD2.AC_DocH_ID" & vbCrLf
                Sql_Select &= vbTab & "WHEN A.FA_Fix_AssetOperationType_ID = " & CType(ERP_Common.Enums.FA_Fix_AssetOperationType.جابجایی_دارایی, Integer) & " THEN DD3.AC_DocH_ID" & vbCrLf
                '-----------------------------------------------------------------------------
                Sql_Select &= vbTab & "WHEN A.FA_Fix_AssetOperationType_ID = " & CType(ERP_Common.Enums.FA_Fix_AssetOperationType.تغییر_متصدی_دارایی, Integer) & " THEN DD4.AC_DocH_ID" & vbCrLf
                Sql_Select &= vbTab & "WHEN A.FA_Fix_AssetOperationType_ID = " & CType(ERP_Common.Enums.FA_Fix_AssetOperationType.اصلاح_مقدار_دارایی, Integer) & " THEN DD5.AC_DocH_ID" & vbCrLf

                Sql_Select &= vbTab & "WHEN A.FA_Fix_AssetOperationType_ID = " & CType(ERP_Common.Enums.FA_Fix_AssetOperationType.تغییر_واحد_دارایی, Integer) & " THEN DD6.AC_DocH_ID" & vbCrLf
                Sql_Select &= vbTab & "WHEN A.FA_Fix_AssetOperationType_ID = " & CType(ERP_Common.Enums.FA_Fix_AssetOperationType.تغییر_روش_استهلاک_دارایی, Integer) & " THEN DD7.AC_DocH_ID" & vbCrLf
                Sql_Select &= vbTab & "WHEN A.FA_Fix_AssetOperationType_ID = " & CType(ERP_Common.Enums.FA_Fix_AssetOperationType.امحاء_و_از_رده_خارج_کردن_دارایی, Integer) & " THEN DD8.AC_DocH_ID" & vbCrLf

                Sql_Select &= vbTab & "WHEN A.FA_Fix_AssetOperationType_ID = " & CType(ERP_Common.Enums.FA_Fix_AssetOperationType.محاسبه_استهلاک_دارایی, Integer) & " THEN DD9.AC_DocH_ID" & vbCrLf
                ' Closes the first CASE. Each branch reads AC_DocH_ID from the detail alias of its
                ' own type (DD1 to DD9), so the result comes from the one join set that can match
                ' this row.
                Sql_Select &= "END AS AC_DocH_ID" & vbCrLf
                'AC_DocH_DocNo
                '------------
                Sql_Select &= ",CASE " & vbCrLf

                ' The second CASE uses the same type order and takes DocNo from the header alias
                ' DH1 to DH9. This keeps the number consistent with the AC_DocH_ID chosen above.
                Sql_Select &= vbTab & "WHEN A.FA_Fix_AssetOperationType_ID = " & CType(ERP_Common.Enums.FA_Fix_AssetOperationType.ثبت_اولیه_دارایی, Integer) & " THEN DH1.DocNo" & vbCrLf
                '-----------------------------------------------------------------------------------
                Sql_Select &= vbTab & "WHEN A.FA_Fix_AssetOperationType_ID = " & CType(ERP_Common.Enums.FA_Fix_AssetOperationType.کم_یا_زیاد_کردن_ارزش_دارایی, Integer) & " THEN DH2.DocNo" & vbCrLf
                Sql_Select &= vbTab & "WHEN A.FA_Fix_AssetOperationType_ID = " & CType(ERP_Common.Enums.FA_Fix_AssetOperationType.جابجایی_دارایی, Integer) & " THEN DH3.DocNo" & vbCrLf
                '-----------------------------------------------------------------------------
                Sql_Select &= vbTab & "WHEN A.FA_Fix_AssetOperationType_ID = " & CType(ERP_Common.Enums.FA_Fix_AssetOperationType.تغییر_متصدی_دارایی, Integer) & " THEN DH4.DocNo" & vbCrLf
                Sql_Select &= vbTab & "WHEN A.FA_Fix_AssetOperationType_ID = " & CType(ERP_Common.Enums.FA_Fix_AssetOperationType.اصلاح_مقدار_دارایی, Integer) & " THEN DH5.DocNo" & vbCrLf

                Sql_Select &= vbTab & "WHEN A.FA_Fix_AssetOperationType_ID = " & CType(ERP_Common.Enums.FA_Fix_AssetOperationType.تغییر_واحد_دارایی, Integer) & " THEN DH6.DocNo" & vbCrLf
                Sql_Select &= vbTab & "WHEN A.FA_Fix_AssetOperationType_ID = " & CType(ERP_Common.Enums.FA_Fix_AssetOperationType.تغییر_روش_استهلاک_دارایی, Integer) & " THEN DH7.DocNo" & vbCrLf
                Sql_Select &= vbTab & "WHEN A.FA_Fix_AssetOperationType_ID = " & CType(ERP_Common.Enums.FA_Fix_AssetOperationType.امحاء_و_از_رده_خارج_کردن_دارایی, Integer) & " THEN DH8.DocNo" & vbCrLf

                Sql_Select &= vbTab & "WHEN A.FA_Fix_AssetOperationType_ID = " & CType(ERP_Common.Enums.FA_Fix_AssetOperationType.محاسبه_استهلاک_دارایی, Integer) & " THEN DH9.DocNo" & vbCrLf
                ' Closes the document-number CASE. A row with no matching document in its own join
                ' set gets NULL here, as it does for AC_DocH_ID.
                Sql_Select &= "END AS AC_DocH_DocNo" & vbCrLf
                'AC_FinancialYear_ID_N
                '------------
                Sql_Select &= ",CASE " & vbCrLf

                ' The third CASE takes RowName from the financial-year alias FY1 to FY9, reached
                ' through the header of the same join set.
                Sql_Select &= vbTab & "WHEN A.FA_Fix_AssetOperationType_ID = " & CType(ERP_Common.Enums.FA_Fix_AssetOperationType.ثبت_اولیه_دارایی, Integer) & " THEN FY1.RowName" & vbCrLf
                '-----------------------------------------------------------------------------------
                Sql_Select &= vbTab & "WHEN A.FA_Fix_AssetOperationType_ID = " & CType(ERP_Common.Enums.FA_Fix_AssetOperationType.کم_یا_زیاد_کردن_ارزش_دارایی, Integer) & " THEN FY2.RowName" & vbCrLf
                Sql_Select &= vbTab & "WHEN A.FA_Fix_AssetOperationType_ID = " & CType(ERP_Common.Enums.FA_Fix_AssetOperationType.جابجایی_دارایی, Integer) & " THEN FY3.RowName" & vbCrLf
                '-----------------------------------------------------------------------------
                Sql_Select &= vbTab & "WHEN A.FA_Fix_AssetOperationType_ID = " & CType(ERP_Common.Enums.FA_Fix_AssetOperationType.تغییر_متصدی_دارایی, Integer) & " THEN FY4.RowName" & vbCrLf
                Sql_Select &= vbTab & "WHEN A.FA_Fix_AssetOperationType_ID = " & CType(ERP_Common.Enums.FA_Fix_AssetOperationType.اصلاح_مقدار_دارایی, Integer) & " THEN FY5.RowName" & vbCrLf

                Sql_Select &= vbTab & "WHEN A.FA_Fix_AssetOperationType_ID = " & CType(ERP_Common.Enums.FA_Fix_AssetOperationType.تغییر_واحد_دارایی, Integer) & " THEN FY6.RowName" & vbCrLf
                Sql_Select &= vbTab & "WHEN A.FA_Fix_AssetOperationType_ID = " & CType(ERP_Common.Enums.FA_Fix_AssetOperationType.تغییر_روش_استهلاک_دارایی, Integer) & " THEN FY7.RowName" & vbCrLf
                Sql_Select &= vbTab & "WHEN A.FA_Fix_AssetOperationType_ID = " & CType(ERP_Common.Enums.FA_Fix_AssetOperationType.امحاء_و_از_رده_خارج_کردن_دارایی, Integer) & " THEN FY8.RowName" & vbCrLf

                Sql_Select &= vbTab & "WHEN A.FA_Fix_AssetOperationType_ID = " & CType(ERP_Common.Enums.FA_Fix_AssetOperationType.محاسبه_استهلاک_دارایی, Integer) & " THEN FY9.RowName" & vbCrLf
                ' Adding a tenth operation type would require a WHEN in each of these three CASE
                ' expressions and a new DD/DH/FY join set below, in both this method and Report_1.
                Sql_Select &= "END AS AC_FinancialYear_ID_N" & vbCrLf

                '----------------------------------------------------------------------
                Sql_Select &= ",U1.RowName AS InsertedBy_N" & vbCrLf
                ' U1 and U2 resolve InsertedBy and UpdatedBy to user names. UpdatedBy_N is NULL
                ' for rows that have never gone through Update_ or Update_2.
                Sql_Select &= ",U2.RowName AS UpdatedBy_N" & vbCrLf

                ' Every join below is a LEFT JOIN, so a missing lookup, clerk, person, document or
                ' user row produces NULL columns instead of dropping the operation from the
                ' result.
                Sql_Select &= "FROM FA_AssetOperation A " & vbCrLf
                Sql_Select &= "LEFT JOIN FA_Fix_AssetOperationType FAOT ON A.FA_Fix_AssetOperationType_ID = FAOT.RowID" & vbCrLf
                Sql_Select &= "LEFT JOIN FA_AssetGroup AG ON A.FA_AssetGroup_ID = AG.RowID" & vbCrLf
                Sql_Select &= "LEFT JOIN FA_AssetPlace AP ON A.FA_AssetPlace_ID = AP.RowID" & vbCrLf
                Sql_Select &= "LEFT JOIN FA_Fix_MethodsOfDepreciation FMOD ON A.FA_Fix_MethodsOfDepreciation_ID = FMOD.RowID" & vbCrLf
                'FA_Fix_AssetStatus_ID------------------
                Sql_Select &= "LEFT JOIN FA_Fix_AssetStatus FAS ON A.FA_Fix_AssetStatus_ID = FAS.RowID" & vbCrLf
                'FA_AssetClerk_ID--------------------------------------
                Sql_Select &= "LEFT JOIN FA_AssetClerk AC ON A.FA_AssetClerk_ID = AC.RowID" & vbCrLf
                ' The first hop of the clerk chain: from the FA_AssetClerk row to its
                ' GN_Person_GN_Fix_PersonType row under the alias PFPT_AC, which is kept separate
                ' from the operation's own PFPT.
                Sql_Select &= "LEFT JOIN GN_Person_GN_Fix_PersonType PFPT_AC ON AC.GN_Person_GN_Fix_PersonType_ID = PFPT_AC.RowID" & vbCrLf
                Sql_Select &= "LEFT JOIN GN_Person P_AC ON PFPT_AC.GN_Person_ID = P_AC.RowID" & vbCrLf
                ' The operation's own person link uses the alias pair PFPT and P. This keeps it
                ' apart from the clerk's person, so both can appear on one row.
                Sql_Select &= "LEFT JOIN GN_Person_GN_Fix_PersonType PFPT ON A.GN_Person_GN_Fix_PersonType_ID = PFPT.RowID" & vbCrLf
                Sql_Select &= "LEFT JOIN GN_Person P ON PFPT.GN_Person_ID = P.RowID" & vbCrLf

                '-------------------------------
                Sql_Select &= "LEFT JOIN AC_DocD DD1 ON A.RowID = DD1.AutoDocID AND DD1.AC_Fix_AutoDoc_ID = " & CType(ERP_Common.Enums.AC_Fix_AutoDoc.FA_AssetOperation_ثبت_اولیه_دارایی, Integer) & " AND DD1.AutoDoc_Recognition = 1 AND A.FA_Fix_AssetOperationType_ID = " & CType(ERP_Common.Enums.FA_Fix_AssetOperationType.ثبت_اولیه_دارایی, Integer) & vbCrLf
                ' The DD1 line above matches AC_DocD rows whose AutoDocID is this operation's
                ' RowID, whose AC_Fix_AutoDoc_ID is the matching auto-doc member and whose
                ' AutoDoc_Recognition is 1. It matches only when the operation has the
                ' ثبت_اولیه_دارایی type, so at most one of the nine sets can be filled for a given
                ' row. If several detail rows qualify, the operation is repeated once per row.
                Sql_Select &= "LEFT JOIN AC_DocH DH1 ON DD1.AC_DocH_ID = DH1.RowID" & vbCrLf
                Sql_Select &= "LEFT JOIN AC_FinancialYear FY1 ON DH1.AC_FinancialYear_ID = FY1.RowID" & vbCrLf
                '----------------
                Sql_Select &= "LEFT JOIN AC_DocD DD2 ON A.RowID = DD2.AutoDocID AND DD2.AC_Fix_AutoDoc_ID = " & CType(ERP_Common.Enums.AC_Fix_AutoDoc.FA_AssetOperation_کم_یا_زیاد_کردن_ارزش_دارایی, Integer) & " AND DD2.AutoDoc_Recognition = 1 AND A.FA_Fix_AssetOperationType_ID = " & CType(ERP_Common.Enums.FA_Fix_AssetOperationType.کم_یا_زیاد_کردن_ارزش_دارایی, Integer) & vbCrLf
                ' In each set, the AC_Fix_AutoDoc member and the FA_Fix_AssetOperationType member
                ' must stay paired for the same operation. If they are mismatched, that type's
                ' document columns simply come out NULL, with no error.
                Sql_Select &= "LEFT JOIN AC_DocH DH2 ON DD2.AC_DocH_ID = DH2.RowID" & vbCrLf
                Sql_Select &= "LEFT JOIN AC_FinancialYear FY2 ON DH2.AC_FinancialYear_ID = FY2.RowID" & vbCrLf
                '----------------
                Sql_Select &= "LEFT JOIN AC_DocD DD3 ON A.RowID = DD3.AutoDocID AND DD3.AC_Fix_AutoDoc_ID = " & CType(ERP_Common.Enums.AC_Fix_AutoDoc.FA_AssetOperation_جابجایی_دارایی, Integer) & " AND DD3.AutoDoc_Recognition = 1 AND A.FA_Fix_AssetOperationType_ID = " & CType(ERP_Common.Enums.FA_Fix_AssetOperationType.جابجایی_دارایی, Integer) & vbCrLf
                ' The third set follows the same pattern, and its header joins to its own
                ' financial-year alias, so each CASE branch reads header and year from the same
                ' document.
                Sql_Select &= "LEFT JOIN AC_DocH DH3 ON DD3.AC_DocH_ID = DH3.RowID" & vbCrLf
                Sql_Select &= "LEFT JOIN AC_FinancialYear FY3 ON DH3.AC_FinancialYear_ID = FY3.RowID" & vbCrLf
                '----------------
                Sql_Select &= "LEFT JOIN AC_DocD DD4 ON A.RowID = DD4.AutoDocID AND DD4.AC_Fix_AutoDoc_ID = " & CType(ERP_Common.Enums.AC_Fix_AutoDoc.FA_AssetOperation_تغییر_متصدی_دارایی, Integer) & " AND DD4.AutoDoc_Recognition = 1 AND A.FA_Fix_AssetOperationType_ID = " & CType(ERP_Common.Enums.FA_Fix_AssetOperationType.تغییر_متصدی_دارایی, Integer) & vbCrLf
                Sql_Select &= "LEFT JOIN AC_DocH DH4 ON DD4.AC_DocH_ID = DH4.RowID" & vbCrLf
                Sql_Select &= "LEFT JOIN AC_FinancialYear FY4 ON DH4.AC_FinancialYear_ID = FY4.RowID" & vbCrLf
                '----------------
                Sql_Select &= "LEFT JOIN AC_DocD DD5 ON A.RowID = DD5.AutoDocID AND DD5.AC_Fix_AutoDoc_ID = " & CType(ERP_Common.Enums.AC_Fix_AutoDoc.FA_AssetOperation_اصلاح_مقدار_دارایی, Integer) & " AND DD5.AutoDoc_Recognition = 1 AND A.FA_Fix_AssetOperationType_ID = " & CType(ERP_Common.Enums.FA_Fix_AssetOperationType.اصلاح_مقدار_دارایی, Integer) & vbCrLf
                Sql_Select &= "LEFT JOIN AC_DocH DH5 ON DD5.AC_DocH_ID = DH5.RowID" & vbCrLf
                Sql_Select &= "LEFT JOIN AC_FinancialYear FY5 ON DH5.AC_FinancialYear_ID = FY5.RowID" & vbCrLf

                ' The sixth set, for تغییر_واحد_دارایی. Its condition on
                ' A.FA_Fix_AssetOperationType_ID keeps it empty for rows of any other type, even
                ' when an AC_DocD row carries the same AutoDocID.
                Sql_Select &= "LEFT JOIN AC_DocD DD6 ON A.RowID = DD6.AutoDocID AND DD6.AC_Fix_AutoDoc_ID = " & CType(ERP_Common.Enums.AC_Fix_AutoDoc.FA_AssetOperation_تغییر_واحد_دارایی, Integer) & " AND DD6.AutoDoc_Recognition = 1 AND A.FA_Fix_AssetOperationType_ID = " & CType(ERP_Common.Enums.FA_Fix_AssetOperationType.تغییر_واحد_دارایی, Integer) & vbCrLf
                Sql_Select &= "LEFT JOIN AC_DocH DH6 ON DD6.AC_DocH_ID = DH6.RowID" & vbCrLf
                Sql_Select &= "LEFT JOIN AC_FinancialYear FY6 ON DH6.AC_FinancialYear_ID = FY6.RowID" & vbCrLf
                '----------------
                Sql_Select &= "LEFT JOIN AC_DocD DD7 ON A.RowID = DD7.AutoDocID AND DD7.AC_Fix_AutoDoc_ID = " & CType(ERP_Common.Enums.AC_Fix_AutoDoc.FA_AssetOperation_تغییر_روش_استهلاک_دارایی, Integer) & " AND DD7.AutoDoc_Recognition = 1 AND A.FA_Fix_AssetOperationType_ID = " & CType(ERP_Common.Enums.FA_Fix_AssetOperationType.تغییر_روش_استهلاک_دارایی, Integer) & vbCrLf
                Sql_Select &= "LEFT JOIN AC_DocH DH7 ON DD7.AC_DocH_ID = DH7.RowID" & vbCrLf
                Sql_Select &= "LEFT JOIN AC_FinancialYear FY7 ON DH7.AC_FinancialYear_ID = FY7.RowID" & vbCrLf
                '----------------
                Sql_Select &= "LEFT JOIN AC_DocD DD8 ON A.RowID = DD8.AutoDocID AND DD8.AC_Fix_AutoDoc_ID = " & CType(ERP_Common.Enums.AC_Fix_AutoDoc.FA_AssetOperation_امحاء_و_از_رده_خارج_کردن_دارایی, Integer) & " AND DD8.AutoDoc_Recognition = 1 AND A.FA_Fix_AssetOperationType_ID = " & CType(ERP_Common.Enums.FA_Fix_AssetOperationType.امحاء_و_از_رده_خارج_کردن_دارایی, Integer) & vbCrLf
                Sql_Select &= "LEFT JOIN AC_DocH DH8 ON DD8.AC_DocH_ID = DH8.RowID" & vbCrLf
                Sql_Select &= "LEFT JOIN AC_FinancialYear FY8 ON DH8.AC_FinancialYear_ID = FY8.RowID" & vbCrLf
                '-----------------------------------------------------------------------------
                Sql_Select &= "LEFT JOIN AC_DocD DD9 ON A.RowID = DD9.AutoDocID AND DD9.AC_Fix_AutoDoc_ID = " & CType(ERP_Common.Enums.AC_Fix_AutoDoc.FA_AssetOperation_محاسبه_استهلاک_دارایی, Integer) & " AND DD9.AutoDoc_Recognition = 1 AND A.FA_Fix_AssetOperationType_ID = " & CType(ERP_Common.Enums.FA_Fix_AssetOperationType.محاسبه_استهلاک_دارایی, Integer) & vbCrLf
                ' The ninth set, for محاسبه_استهلاک_دارایی. It is the last one, and it lines up
                ' with the last WHEN of each CASE above.
                Sql_Select &= "LEFT JOIN AC_DocH DH9 ON DD9.AC_DocH_ID = DH9.RowID" & vbCrLf
                Sql_Select &= "LEFT JOIN AC_FinancialYear FY9 ON DH9.AC_FinancialYear_ID = FY9.RowID" & vbCrLf

                Sql_Select &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
                ' U1 and U2 are separate aliases of SC_UserInfo, so the insert and update users
                ' can be different people on the same row.
                Sql_Select &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf


                ' WHERE (1=1) lets every following condition, including the IsActives_ text, begin
                ' with AND without special handling for the first one.
                Sql_Select &= "WHERE (1=1)" & vbCrLf

                ' The company filter uses the session's CurrentCompanyInfo_.RowID, bound as a
                ' parameter further down.
                Sql_Select &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                ' The asset filter is mandatory in Select_All, unlike in Report_1. Passing -1 here
                ' matches only rows whose FA_Asset_ID is actually -1; it does not turn the filter
                ' off.
                Sql_Select &= "AND (A.FA_Asset_ID = @FA_Asset_ID)" & vbCrLf

                ' Appends the activity condition chosen above, or an empty line when all rows are
                ' wanted.
                Sql_Select &= IsActives_ & vbCrLf
                '----------------------------------------------

                Dim Sql_SelectAll_Expression = ""

                ' READ UNCOMMITTED takes no shared locks. Because this query runs on its own
                ' connection, it does not wait on rows that a caller's open transaction on
                ' Connection_ has locked, and it can return rows that transaction has not yet
                ' committed.
                Sql_SelectAll_Expression &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                Sql_SelectAll_Expression &= "SELECT * FROM " & vbCrLf

                ' Wrapping the inner query as the derived table Q gives its computed aliases real
                ' column names that the outer WHERE and ORDER BY can use.
                Sql_SelectAll_Expression &= "(" & Sql_Select & ")Q" & vbCrLf

                Sql_SelectAll_Expression &= "WHERE (1=1) " & vbCrLf
                ' Where_ is appended verbatim after "WHERE (1=1)". It must therefore be empty or
                ' begin with AND or OR, and it can name Q's columns, such as FA_AssetGroup_ID_N or
                ' AC_DocH_DocNo, but not the inner aliases A or AG.
                Sql_SelectAll_Expression &= Where_ & vbCrLf

                ' RowID in Q comes from A.*, and no other selected column is named RowID, so the
                ' sort key is unambiguous.
                Sql_SelectAll_Expression &= "ORDER BY RowID ASC" & vbCrLf
                Sql_SelectAll_Expression &= "" & vbCrLf

                '---------------------------------------------------

                objSqlConnection_.Open()

                ' This command is built by hand rather than by SQL_Builder, so its type, text and
                ' parameters are all set here.
                With objDbCommand_
                    .Connection = objSqlConnection_
                    .CommandType = CommandType.Text
                    .CommandText = Sql_SelectAll_Expression
                    .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                    ' The two parameters named in the inner WHERE are bound here. The company
                    ' comes from the session object, not from an argument.
                    .Parameters.AddWithValue("@FA_Asset_ID", FA_Asset_ID_)
                End With

                objDbDataAdapter_.SelectCommand = objDbCommand_
                ' Fill runs the whole batch, the isolation setting and then the SELECT, and stores
                ' the rows in the first table of the DataSet.
                objDbDataAdapter_.Fill(objDataSet_)

            Catch objException_ As SqlException
                Err_.ErrDesc = objException_.Message
                Err_.ErrNumber = Err.Number & "/" & objException_.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Select_All"
                ' The exception is rethrown after Err_ is filled, so a failed query never returns
                ' a partial table.
                Throw

            Catch objException_ As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Select_All"
                Throw

            Finally
                objDbCommand_.Dispose()
                objDbDataAdapter_.Dispose()
                If objSqlConnection_.State = ConnectionState.Open Then
                    objSqlConnection_.Close()
                End If

            End Try

            ' Fill adds a table for the result set even with no matching rows, so an asset without
            ' operations gives an empty table.
            Return objDataSet_.Tables(0)

        End Function
        '---------------------------------------Select_All_Function_Is_End----------------------------------------------1

#End Region

#Region " Select Reports "

        '---------------------------------------Report_Function_Is_Begin----------------------------------------------1
        Public Function Report_1(ByVal IsActive_ As ERP_Common.Enums.IsActive, _
        ByVal FA_Asset_ID_ As Long, _
        ByVal GN_Person_GN_Fix_PersonType_ID_ As Long, _
        ByVal FA_AssetGroup_ID_ As Long, _
        ByVal FA_AssetPlace_ID_ As Long, _
         ByVal FA_AssetClerk_ID_ As Long, _
        ByVal FA_Fix_AssetOperationType_ID_ As Integer, _
        ByVal FA_Fix_MethodsOfDepreciation_ID_ As Integer, _
        ByVal FA_Fix_MethodsOfAssetCreation_ID_ As Integer, _
        ByVal FDate_FieldName_ As String, _
        ByVal FDate_1_ As String, _
        ByVal FDate_2_ As String, _
        ByVal DocNo_FieldName_ As String, _
        ByVal DocNo_1_ As String, _
        ByVal DocNo_2_ As String, _
        ByVal SearchDocs_ As ERP_Common.Enums.SearchDocs, _
        ByVal Where_ As String) As DataTable

            ' Report_1 builds the same joined columns as Select_All, plus asset details from
            ' FA_Asset. Each ID filter is optional: -1 turns it off. It can also apply a date or
            ' document-number range on a column the caller names, and it appends Where_. There is
            ' no ORDER BY.
            Dim objDataSet_ As New DataSet
            Dim objDbDataAdapter_ As New SqlDataAdapter

            Dim objSqlConnection_ As New SqlConnection(CnString)
            Dim objDbCommand_ As New SqlCommand

            Try

                ' Uses the same IsActive mapping as Select_All: an unlisted enum value behaves
                ' like All.
                Dim IsActives_ As String = ""
                Select Case IsActive_
                    Case ERP_Common.Enums.IsActive.All
                        IsActives_ = ""
                    Case ERP_Common.Enums.IsActive.Active
                        IsActives_ = "and (A.IsActive=1)"
                    Case ERP_Common.Enums.IsActive.NotActive
                        IsActives_ = "and (A.IsActive=0)"
                End Select

                Dim Sql_Select = ""
                Sql_Select &= "SELECT A.*" & vbCrLf
                '-------------- اطلاعات پایه دارایی------------------------------
                'FA_Asset_ID
                Sql_Select &= ",FA.RowCode AS FA_Asset_ID_C" & vbCrLf
                ' Report_1 joins FA_Asset under alias FA, which lets it show the asset's code,
                ' name, plaque and dates. It also makes the FA_Fix_MethodsOfAssetCreation_ID
                ' filter below possible.
                Sql_Select &= ",FA.RowName AS FA_Asset_ID_N" & vbCrLf
                Sql_Select &= ",FA.OldPlaque AS FA_Asset_OldPlaque" & vbCrLf
                Sql_Select &= ",FA.FDateCreation" & vbCrLf
                Sql_Select &= ",FA.FDateStartExploitation" & vbCrLf

                'FA_Fix_AssetOperationType_ID
                Sql_Select &= ",FAOT.Caption AS FA_Fix_AssetOperationType_ID_N" & vbCrLf
                'FA_AssetGroup_ID
                Sql_Select &= ",AG.RowCode AS FA_AssetGroup_ID_C" & vbCrLf
                ' The group and place columns come from the operation row's own foreign keys, so a
                ' report shows the group and place recorded at the time of each operation.
                Sql_Select &= ",AG.RowName AS FA_AssetGroup_ID_N" & vbCrLf
                'FA_AssetPlace_ID
                Sql_Select &= ",AP.RowCode AS FA_AssetPlace_ID_C" & vbCrLf
                Sql_Select &= ",AP.RowName AS FA_AssetPlace_ID_N" & vbCrLf
                'FA_Fix_MethodsOfDepreciation_ID
                Sql_Select &= ",FMOD.Caption AS FA_Fix_MethodsOfDepreciation_ID_N" & vbCrLf
                'FA_Fix_AssetStatus_ID------------------
                Sql_Select &= ",FAS.Caption AS FA_Fix_AssetStatus_ID_N" & vbCrLf
                'FA_AssetClerk_ID--------------------------------------
                Sql_Select &= ",PFPT_AC.RowCode AS FA_AssetClerk_ID_C" & vbCrLf
                ' The clerk and person columns are built exactly as in Select_All, through
                ' PFPT_AC/P_AC and PFPT/P.
                Sql_Select &= ",P_AC.RowName AS FA_AssetClerk_ID_N" & vbCrLf
                Sql_Select &= ",PFPT.RowCode AS GN_Person_GN_Fix_PersonType_ID_C" & vbCrLf
                Sql_Select &= ",P.RowName AS GN_Person_GN_Fix_PersonType_ID_N" & vbCrLf

                'AC_DocH_ID
                '--------------------------
                Sql_Select &= ",CASE " & vbCrLf

                ' This CASE must match Select_All branch for branch. Both methods build the text
                ' separately, so a change to one is not reflected in the other.
                Sql_Select &= vbTab & "WHEN A.FA_Fix_AssetOperationType_ID = " & CType(ERP_Common.Enums.FA_Fix_AssetOperationType.ثبت_اولیه_دارایی, Integer) & " THEN DD1.AC_DocH_ID" & vbCrLf
                '-----------------------------------------------------------------------------------
                Sql_Select &= vbTab & "WHEN A.FA_Fix_AssetOperationType_ID = " & CType(ERP_Common.Enums.FA_Fix_AssetOperationType.کم_یا_زیاد_کردن_ارزش_دارایی, Integer) & " THEN DD2.AC_DocH_ID" & vbCrLf
                Sql_Select &= vbTab & "WHEN A.FA_Fix_AssetOperationType_ID = " & CType(ERP_Common.Enums.FA_Fix_AssetOperationType.جابجایی_دارایی, Integer) & " THEN DD3.AC_DocH_ID" & vbCrLf
                '-----------------------------------------------------------------------------
                Sql_Select &= vbTab & "WHEN A.FA_Fix_AssetOperationType_ID = " & CType(ERP_Common.Enums.FA_Fix_AssetOperationType.تغییر_متصدی_دارایی, Integer) & " THEN DD4.AC_DocH_ID" & vbCrLf
                Sql_Select &= vbTab & "WHEN A.FA_Fix_AssetOperationType_ID = " & CType(ERP_Common.Enums.FA_Fix_AssetOperationType.اصلاح_مقدار_دارایی, Integer) & " THEN DD5.AC_DocH_ID" & vbCrLf

                Sql_Select &= vbTab & "WHEN A.FA_Fix_AssetOperationType_ID = " & CType(ERP_Common.Enums.FA_Fix_AssetOperationType.تغییر_واحد_دارایی, Integer) & " THEN DD6.AC_DocH_ID" & vbCrLf
                Sql_Select &= vbTab & "WHEN A.FA_Fix_AssetOperationType_ID = " & CType(ERP_Common.Enums.FA_Fix_AssetOperationType.تغییر_روش_استهلاک_دارایی, Integer) & " THEN DD7.AC_DocH_ID" & vbCrLf
                Sql_Select &= vbTab & "WHEN A.FA_Fix_AssetOperationType_ID = " & CType(ERP_Common.Enums.FA_Fix_AssetOperationType.امحاء_و_از_رده_خارج_کردن_دارایی, Integer) & " THEN DD8.AC_DocH_ID" & vbCrLf

                Sql_Select &= vbTab & "WHEN A.FA_Fix_AssetOperationType_ID = " & CType(ERP_Common.Enums.FA_Fix_AssetOperationType.محاسبه_استهلاک_دارایی, Integer) & " THEN DD9.AC_DocH_ID" & vbCrLf
                ' Closes the AC_DocH_ID CASE. As in Select_All, a row whose type matches no WHEN
                ' gets NULL.
                Sql_Select &= "END AS AC_DocH_ID" & vbCrLf
                'AC_DocH_DocNo
                '------------
                Sql_Select &= ",CASE " & vbCrLf

                ' The document number comes from the same join set as the ID above, because both
                ' CASEs test the same types in the same order.
                Sql_Select &= vbTab & "WHEN A.FA_Fix_AssetOperationType_ID = " & CType(ERP_Common.Enums.FA_Fix_AssetOperationType.ثبت_اولیه_دارایی, Integer) & " THEN DH1.DocNo" & vbCrLf
                '-----------------------------------------------------------------------------------
                Sql_Select &= vbTab & "WHEN A.FA_Fix_AssetOperationType_ID = " & CType(ERP_Common.Enums.FA_Fix_AssetOperationType.کم_یا_زیاد_کردن_ارزش_دارایی, Integer) & " THEN DH2.DocNo" & vbCrLf
                Sql_Select &= vbTab & "WHEN A.FA_Fix_AssetOperationType_ID = " & CType(ERP_Common.Enums.FA_Fix_AssetOperationType.جابجایی_دارایی, Integer) & " THEN DH3.DocNo" & vbCrLf
                '-----------------------------------------------------------------------------
                Sql_Select &= vbTab & "WHEN A.FA_Fix_AssetOperationType_ID = " & CType(ERP_Common.Enums.FA_Fix_AssetOperationType.تغییر_متصدی_دارایی, Integer) & " THEN DH4.DocNo" & vbCrLf
                Sql_Select &= vbTab & "WHEN A.FA_Fix_AssetOperationType_ID = " & CType(ERP_Common.Enums.FA_Fix_AssetOperationType.اصلاح_مقدار_دارایی, Integer) & " THEN DH5.DocNo" & vbCrLf

                Sql_Select &= vbTab & "WHEN A.FA_Fix_AssetOperationType_ID = " & CType(ERP_Common.Enums.FA_Fix_AssetOperationType.تغییر_واحد_دارایی, Integer) & " THEN DH6.DocNo" & vbCrLf
                Sql_Select &= vbTab & "WHEN A.FA_Fix_AssetOperationType_ID = " & CType(ERP_Common.Enums.FA_Fix_AssetOperationType.تغییر_روش_استهلاک_دارایی, Integer) & " THEN DH7.DocNo" & vbCrLf
                Sql_Select &= vbTab & "WHEN A.FA_Fix_AssetOperationType_ID = " & CType(ERP_Common.Enums.FA_Fix_AssetOperationType.امحاء_و_از_رده_خارج_کردن_دارایی, Integer) & " THEN DH8.DocNo" & vbCrLf

                Sql_Select &= vbTab & "WHEN A.FA_Fix_AssetOperationType_ID = " & CType(ERP_Common.Enums.FA_Fix_AssetOperationType.محاسبه_استهلاک_دارایی, Integer) & " THEN DH9.DocNo" & vbCrLf
                Sql_Select &= "END AS AC_DocH_DocNo" & vbCrLf
                'AC_FinancialYear_ID_N
                '------------
                Sql_Select &= ",CASE " & vbCrLf

                ' The financial-year name follows the same type-to-join-set mapping as the two
                ' CASEs before it.
                Sql_Select &= vbTab & "WHEN A.FA_Fix_AssetOperationType_ID = " & CType(ERP_Common.Enums.FA_Fix_AssetOperationType.ثبت_اولیه_دارایی, Integer) & " THEN FY1.RowName" & vbCrLf
                '-----------------------------------------------------------------------------------
                Sql_Select &= vbTab & "WHEN A.FA_Fix_AssetOperationType_ID = " & CType(ERP_Common.Enums.FA_Fix_AssetOperationType.کم_یا_زیاد_کردن_ارزش_دارایی, Integer) & " THEN FY2.RowName" & vbCrLf
                Sql_Select &= vbTab & "WHEN A.FA_Fix_AssetOperationType_ID = " & CType(ERP_Common.Enums.FA_Fix_AssetOperationType.جابجایی_دارایی, Integer) & " THEN FY3.RowName" & vbCrLf
                '-----------------------------------------------------------------------------
                Sql_Select &= vbTab & "WHEN A.FA_Fix_AssetOperationType_ID = " & CType(ERP_Common.Enums.FA_Fix_AssetOperationType.تغییر_متصدی_دارایی, Integer) & " THEN FY4.RowName" & vbCrLf
                Sql_Select &= vbTab & "WHEN A.FA_Fix_AssetOperationType_ID = " & CType(ERP_Common.Enums.FA_Fix_AssetOperationType.اصلاح_مقدار_دارایی, Integer) & " THEN FY5.RowName" & vbCrLf

                Sql_Select &= vbTab & "WHEN A.FA_Fix_AssetOperationType_ID = " & CType(ERP_Common.Enums.FA_Fix_AssetOperationType.تغییر_واحد_دارایی, Integer) & " THEN FY6.RowName" & vbCrLf
                Sql_Select &= vbTab & "WHEN A.FA_Fix_AssetOperationType_ID = " & CType(ERP_Common.Enums.FA_Fix_AssetOperationType.تغییر_روش_استهلاک_دارایی, Integer) & " THEN FY7.RowName" & vbCrLf
                Sql_Select &= vbTab & "WHEN A.FA_Fix_AssetOperationType_ID = " & CType(ERP_Common.Enums.FA_Fix_AssetOperationType.امحاء_و_از_رده_خارج_کردن_دارایی, Integer) & " THEN FY8.RowName" & vbCrLf

                Sql_Select &= vbTab & "WHEN A.FA_Fix_AssetOperationType_ID = " & CType(ERP_Common.Enums.FA_Fix_AssetOperationType.محاسبه_استهلاک_دارایی, Integer) & " THEN FY9.RowName" & vbCrLf
                Sql_Select &= "END AS AC_FinancialYear_ID_N" & vbCrLf
                '----------------------------------------------------------------------
                Sql_Select &= ",U1.RowName AS InsertedBy_N" & vbCrLf
                ' As in Select_All, the two user names come from separate SC_UserInfo aliases.
                Sql_Select &= ",U2.RowName AS UpdatedBy_N" & vbCrLf

                ' All joins are LEFT JOINs, so an operation whose asset row is missing still
                ' appears, with the FA columns NULL.
                Sql_Select &= "FROM FA_AssetOperation A " & vbCrLf
                'اطلاعات پایه دارایی
                Sql_Select &= "LEFT JOIN FA_Asset FA ON A.FA_Asset_ID = FA.RowID" & vbCrLf
                'FA_Fix_AssetOperationType_ID
                Sql_Select &= "LEFT JOIN FA_Fix_AssetOperationType FAOT ON A.FA_Fix_AssetOperationType_ID = FAOT.RowID" & vbCrLf
                'FA_AssetGroup_ID
                Sql_Select &= "LEFT JOIN FA_AssetGroup AG ON A.FA_AssetGroup_ID = AG.RowID" & vbCrLf
                'FA_AssetPlace_ID
                Sql_Select &= "LEFT JOIN FA_AssetPlace AP ON A.FA_AssetPlace_ID = AP.RowID" & vbCrLf
                'FA_Fix_MethodsOfDepreciation_ID
                Sql_Select &= "LEFT JOIN FA_Fix_MethodsOfDepreciation FMOD ON A.FA_Fix_MethodsOfDepreciation_ID = FMOD.RowID" & vbCrLf
                'FA_Fix_AssetStatus_ID------------------
                Sql_Select &= "LEFT JOIN FA_Fix_AssetStatus FAS ON A.FA_Fix_AssetStatus_ID = FAS.RowID" & vbCrLf
                'FA_AssetClerk_ID--------------------------------------
                Sql_Select &= "LEFT JOIN FA_AssetClerk AC ON A.FA_AssetClerk_ID = AC.RowID" & vbCrLf
                ' The first hop of the clerk chain, identical to Select_All. The alias PFPT_AC
                ' keeps it apart from the operation's own person link.
                Sql_Select &= "LEFT JOIN GN_Person_GN_Fix_PersonType PFPT_AC ON AC.GN_Person_GN_Fix_PersonType_ID = PFPT_AC.RowID" & vbCrLf
                Sql_Select &= "LEFT JOIN GN_Person P_AC ON PFPT_AC.GN_Person_ID = P_AC.RowID" & vbCrLf
                Sql_Select &= "LEFT JOIN GN_Person_GN_Fix_PersonType PFPT ON A.GN_Person_GN_Fix_PersonType_ID = PFPT.RowID" & vbCrLf
                Sql_Select &= "LEFT JOIN GN_Person P ON PFPT.GN_Person_ID = P.RowID" & vbCrLf

                '-------------------------------
                Sql_Select &= "LEFT JOIN AC_DocD DD1 ON A.RowID = DD1.AutoDocID AND DD1.AC_Fix_AutoDoc_ID = " & CType(ERP_Common.Enums.AC_Fix_AutoDoc.FA_AssetOperation_ثبت_اولیه_دارایی, Integer) & " AND DD1.AutoDoc_Recognition = 1 AND A.FA_Fix_AssetOperationType_ID = " & CType(ERP_Common.Enums.FA_Fix_AssetOperationType.ثبت_اولیه_دارایی, Integer) & vbCrLf
                ' The nine document join sets repeat Select_All's conditions exactly. Each set
                ' fills only for rows of its own operation type.
                Sql_Select &= "LEFT JOIN AC_DocH DH1 ON DD1.AC_DocH_ID = DH1.RowID" & vbCrLf
                Sql_Select &= "LEFT JOIN AC_FinancialYear FY1 ON DH1.AC_FinancialYear_ID = FY1.RowID" & vbCrLf
                '----------------
                Sql_Select &= "LEFT JOIN AC_DocD DD2 ON A.RowID = DD2.AutoDocID AND DD2.AC_Fix_AutoDoc_ID = " & CType(ERP_Common.Enums.AC_Fix_AutoDoc.FA_AssetOperation_کم_یا_زیاد_کردن_ارزش_دارایی, Integer) & " AND DD2.AutoDoc_Recognition = 1 AND A.FA_Fix_AssetOperationType_ID = " & CType(ERP_Common.Enums.FA_Fix_AssetOperationType.کم_یا_زیاد_کردن_ارزش_دارایی, Integer) & vbCrLf
                Sql_Select &= "LEFT JOIN AC_DocH DH2 ON DD2.AC_DocH_ID = DH2.RowID" & vbCrLf
                Sql_Select &= "LEFT JOIN AC_FinancialYear FY2 ON DH2.AC_FinancialYear_ID = FY2.RowID" & vbCrLf
                '----------------
                Sql_Select &= "LEFT JOIN AC_DocD DD3 ON A.RowID = DD3.AutoDocID AND DD3.AC_Fix_AutoDoc_ID = " & CType(ERP_Common.Enums.AC_Fix_AutoDoc.FA_AssetOperation_جابجایی_دارایی, Integer) & " AND DD3.AutoDoc_Recognition = 1 AND A.FA_Fix_AssetOperationType_ID = " & CType(ERP_Common.Enums.FA_Fix_AssetOperationType.جابجایی_دارایی, Integer) & vbCrLf
                Sql_Select &= "LEFT JOIN AC_DocH DH3 ON DD3.AC_DocH_ID = DH3.RowID" & vbCrLf
                Sql_Select &= "LEFT JOIN AC_FinancialYear FY3 ON DH3.AC_FinancialYear_ID = FY3.RowID" & vbCrLf
                '----------------
                Sql_Select &= "LEFT JOIN AC_DocD DD4 ON A.RowID = DD4.AutoDocID AND DD4.AC_Fix_AutoDoc_ID = " & CType(ERP_Common.Enums.AC_Fix_AutoDoc.FA_AssetOperation_تغییر_متصدی_دارایی, Integer) & " AND DD4.AutoDoc_Recognition = 1 AND A.FA_Fix_AssetOperationType_ID = " & CType(ERP_Common.Enums.FA_Fix_AssetOperationType.تغییر_متصدی_دارایی, Integer) & vbCrLf
                Sql_Select &= "LEFT JOIN AC_DocH DH4 ON DD4.AC_DocH_ID = DH4.RowID" & vbCrLf
                Sql_Select &= "LEFT JOIN AC_FinancialYear FY4 ON DH4.AC_FinancialYear_ID = FY4.RowID" & vbCrLf
                '----------------
                Sql_Select &= "LEFT JOIN AC_DocD DD5 ON A.RowID = DD5.AutoDocID AND DD5.AC_Fix_AutoDoc_ID = " & CType(ERP_Common.Enums.AC_Fix_AutoDoc.FA_AssetOperation_اصلاح_مقدار_دارایی, Integer) & " AND DD5.AutoDoc_Recognition = 1 AND A.FA_Fix_AssetOperationType_ID = " & CType(ERP_Common.Enums.FA_Fix_AssetOperationType.اصلاح_مقدار_دارایی, Integer) & vbCrLf
                Sql_Select &= "LEFT JOIN AC_DocH DH5 ON DD5.AC_DocH_ID = DH5.RowID" & vbCrLf
                Sql_Select &= "LEFT JOIN AC_FinancialYear FY5 ON DH5.AC_FinancialYear_ID = FY5.RowID" & vbCrLf

                ' The sixth set, identical in form to Select_All's. The pairing of auto-doc member
                ' and operation-type member must be kept the same in both methods.
                Sql_Select &= "LEFT JOIN AC_DocD DD6 ON A.RowID = DD6.AutoDocID AND DD6.AC_Fix_AutoDoc_ID = " & CType(ERP_Common.Enums.AC_Fix_AutoDoc.FA_AssetOperation_تغییر_واحد_دارایی, Integer) & " AND DD6.AutoDoc_Recognition = 1 AND A.FA_Fix_AssetOperationType_ID = " & CType(ERP_Common.Enums.FA_Fix_AssetOperationType.تغییر_واحد_دارایی, Integer) & vbCrLf
                Sql_Select &= "LEFT JOIN AC_DocH DH6 ON DD6.AC_DocH_ID = DH6.RowID" & vbCrLf
                Sql_Select &= "LEFT JOIN AC_FinancialYear FY6 ON DH6.AC_FinancialYear_ID = FY6.RowID" & vbCrLf
                '----------------
                Sql_Select &= "LEFT JOIN AC_DocD DD7 ON A.RowID = DD7.AutoDocID AND DD7.AC_Fix_AutoDoc_ID = " & CType(ERP_Common.Enums.AC_Fix_AutoDoc.FA_AssetOperation_تغییر_روش_استهلاک_دارایی, Integer) & " AND DD7.AutoDoc_Recognition = 1 AND A.FA_Fix_AssetOperationType_ID = " & CType(ERP_Common.Enums.FA_Fix_AssetOperationType.تغییر_روش_استهلاک_دارایی, Integer) & vbCrLf
                Sql_Select &= "LEFT JOIN AC_DocH DH7 ON DD7.AC_DocH_ID = DH7.RowID" & vbCrLf
                Sql_Select &= "LEFT JOIN AC_FinancialYear FY7 ON DH7.AC_FinancialYear_ID = FY7.RowID" & vbCrLf
                '----------------
                Sql_Select &= "LEFT JOIN AC_DocD DD8 ON A.RowID = DD8.AutoDocID AND DD8.AC_Fix_AutoDoc_ID = " & CType(ERP_Common.Enums.AC_Fix_AutoDoc.FA_AssetOperation_امحاء_و_از_رده_خارج_کردن_دارایی, Integer) & " AND DD8.AutoDoc_Recognition = 1 AND A.FA_Fix_AssetOperationType_ID = " & CType(ERP_Common.Enums.FA_Fix_AssetOperationType.امحاء_و_از_رده_خارج_کردن_دارایی, Integer) & vbCrLf
                Sql_Select &= "LEFT JOIN AC_DocH DH8 ON DD8.AC_DocH_ID = DH8.RowID" & vbCrLf
                Sql_Select &= "LEFT JOIN AC_FinancialYear FY8 ON DH8.AC_FinancialYear_ID = FY8.RowID" & vbCrLf
                '-----------------------------------------------------------------------------
                Sql_Select &= "LEFT JOIN AC_DocD DD9 ON A.RowID = DD9.AutoDocID AND DD9.AC_Fix_AutoDoc_ID = " & CType(ERP_Common.Enums.AC_Fix_AutoDoc.FA_AssetOperation_محاسبه_استهلاک_دارایی, Integer) & " AND DD9.AutoDoc_Recognition = 1 AND A.FA_Fix_AssetOperationType_ID = " & CType(ERP_Common.Enums.FA_Fix_AssetOperationType.محاسبه_استهلاک_دارایی, Integer) & vbCrLf
                ' The ninth set, for محاسبه_استهلاک_دارایی, the last branch of each CASE above.
                Sql_Select &= "LEFT JOIN AC_DocH DH9 ON DD9.AC_DocH_ID = DH9.RowID" & vbCrLf
                Sql_Select &= "LEFT JOIN AC_FinancialYear FY9 ON DH9.AC_FinancialYear_ID = FY9.RowID" & vbCrLf

                Sql_Select &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
                Sql_Select &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf


                ' WHERE (1=1) anchors the run of optional AND conditions, so any of them can be
                ' left out without breaking the syntax.
                Sql_Select &= "WHERE (1=1)" & vbCrLf
                '-------------------------------------------------------------------------
                Sql_Select &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                ' Here -1 means "no filter". With FA_Asset_ID_ = -1, FA_AssetGroup_ID_ = 7 and
                ' every other ID -1, the only conditions are the company and A.FA_AssetGroup_ID =
                ' 7.
                If FA_Asset_ID_ <> -1 Then
                    Sql_Select &= "AND (A.FA_Asset_ID = @FA_Asset_ID)" & vbCrLf
                End If
                ' This filter tests the asset table's column through alias FA, not the operation
                ' row, and it works only because Report_1 joins FA_Asset.
                If FA_Fix_MethodsOfAssetCreation_ID_ <> -1 Then
                    Sql_Select &= "AND (FA.FA_Fix_MethodsOfAssetCreation_ID = @FA_Fix_MethodsOfAssetCreation_ID)" & vbCrLf
                End If
                ' The group, place, clerk, person, method and type filters all test the operation
                ' row's own columns, so they match the value recorded on each operation, not the
                ' asset's current value.
                If FA_AssetGroup_ID_ <> -1 Then
                    Sql_Select &= "AND (A.FA_AssetGroup_ID = @FA_AssetGroup_ID)" & vbCrLf
                End If
                If FA_AssetPlace_ID_ <> -1 Then
                    Sql_Select &= "AND (A.FA_AssetPlace_ID = @FA_AssetPlace_ID)" & vbCrLf
                End If
                If FA_AssetClerk_ID_ <> -1 Then
                    Sql_Select &= "AND (A.FA_AssetClerk_ID = @FA_AssetClerk_ID)" & vbCrLf
                End If
                If GN_Person_GN_Fix_PersonType_ID_ <> -1 Then
                    Sql_Select &= "AND (A.GN_Person_GN_Fix_PersonType_ID = @GN_Person_GN_Fix_PersonType_ID)" & vbCrLf
                End If
                If FA_Fix_MethodsOfDepreciation_ID_ <> -1 Then
                    Sql_Select &= "AND (A.FA_Fix_MethodsOfDepreciation_ID = @FA_Fix_MethodsOfDepreciation_ID)" & vbCrLf
                End If
                ' The type filter restricts the report to one operation type. Combined with the
                ' CASE logic, it returns document columns from that type's join set only.
                If FA_Fix_AssetOperationType_ID_ <> -1 Then
                    Sql_Select &= "AND (A.FA_Fix_AssetOperationType_ID = @FA_Fix_AssetOperationType_ID)" & vbCrLf
                End If
                '----------------------------------------------------------------------------------------
                Select Case SearchDocs_
                    ' FDate_FieldName_ is inserted as raw text. It must be a column expression
                    ' valid inside the inner query, such as A.FDate or FA.FDateCreation; the
                    ' bounds themselves are parameters.
                    Case ERP_Common.Enums.SearchDocs.FDateSearch
                        Sql_Select &= "AND (" & FDate_FieldName_ & " BETWEEN @FDate_1 AND @FDate_2 )" & vbCrLf
                    ' DocNo_FieldName_ is likewise raw text, for example A.DocNo or the header's
                    ' DH1.DocNo. The string bounds are compared following SQL Server's conversion
                    ' rules for that column's type.
                    Case ERP_Common.Enums.SearchDocs.DocNoSearch
                        Sql_Select &= "AND (" & DocNo_FieldName_ & " BETWEEN @DocNo_1 AND @DocNo_2 )" & vbCrLf
                    ' With All, no range condition is added, although the four range parameters
                    ' are still bound below and simply go unused.
                    Case ERP_Common.Enums.SearchDocs.All
                End Select

                ' The activity condition is added after the range condition; both sit inside Q,
                ' before the caller's Where_.
                Sql_Select &= IsActives_ & vbCrLf
                '----------------------------------------------

                Dim Sql_SelectAll_Expression = ""

                ' Same READ UNCOMMITTED setting as Select_All: the report does not wait on locks
                ' held by other transactions and can include their uncommitted rows.
                Sql_SelectAll_Expression &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                Sql_SelectAll_Expression &= "SELECT * FROM " & vbCrLf

                Sql_SelectAll_Expression &= "(" & Sql_Select & ")Q" & vbCrLf

                Sql_SelectAll_Expression &= "WHERE (1=1) " & vbCrLf
                ' Where_ is appended verbatim after the outer WHERE (1=1). It must start with AND
                ' or OR, or be empty, and it can use Q's computed aliases.
                Sql_SelectAll_Expression &= Where_ & vbCrLf

                ' There is no ORDER BY, so the order of report rows is not defined by the query,
                ' and callers that need an order must sort the table themselves.
                Sql_SelectAll_Expression &= "" & vbCrLf

                '---------------------------------------------------

                objSqlConnection_.Open()

                With objDbCommand_
                    .Connection = objSqlConnection_
                    .CommandType = CommandType.Text
                    .CommandText = Sql_SelectAll_Expression
                    .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                    ' Every parameter is bound whether or not its condition made it into the text;
                    ' unused ones are simply not referenced. AddWithValue infers bigint for Long,
                    ' int for Integer and nvarchar for String.
                    .Parameters.AddWithValue("@FA_Asset_ID", FA_Asset_ID_)
                    .Parameters.AddWithValue("@FA_AssetGroup_ID", FA_AssetGroup_ID_)
                    .Parameters.AddWithValue("@FA_AssetPlace_ID", FA_AssetPlace_ID_)
                    .Parameters.AddWithValue("@FA_AssetClerk_ID", FA_AssetClerk_ID_)
                    .Parameters.AddWithValue("@GN_Person_GN_Fix_PersonType_ID", GN_Person_GN_Fix_PersonType_ID_)
                    .Parameters.AddWithValue("@FA_Fix_MethodsOfDepreciation_ID", FA_Fix_MethodsOfDepreciation_ID_)
                    .Parameters.AddWithValue("@FA_Fix_MethodsOfAssetCreation_ID", FA_Fix_MethodsOfAssetCreation_ID_)
                    .Parameters.AddWithValue("@FA_Fix_AssetOperationType_ID", FA_Fix_AssetOperationType_ID_)
                    ' The four range parameters are always bound, but only the pair matching
                    ' SearchDocs_ is referenced by the query text.
                    .Parameters.AddWithValue("@FDate_1", FDate_1_)
                    .Parameters.AddWithValue("@FDate_2", FDate_2_)
                    .Parameters.AddWithValue("@DocNo_1", DocNo_1_)
                    .Parameters.AddWithValue("@DocNo_2", DocNo_2_)
                End With

                objDbDataAdapter_.SelectCommand = objDbCommand_
                ' A single Fill runs the isolation setting and the report query together on this
                ' method's own connection.
                objDbDataAdapter_.Fill(objDataSet_)

            Catch objException_ As SqlException
                Err_.ErrDesc = objException_.Message
                Err_.ErrNumber = Err.Number & "/" & objException_.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Report_1"
                ' The exception is rethrown after Err_ is filled, matching Select_All and
                ' Select_By_RowID.
                Throw

            Catch objException_ As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Report_1"
                Throw

            Finally
                objDbCommand_.Dispose()
                objDbDataAdapter_.Dispose()
                If objSqlConnection_.State = ConnectionState.Open Then
                    objSqlConnection_.Close()
                End If

            End Try

            ' Returns the first table, which is empty when no operation passes the filters.
            Return objDataSet_.Tables(0)

        End Function
        '---------------------------------------Report_Function_Is_End----------------------------------------------1

#End Region

#Region " Get Function For - FA_AssetOperation "


        '-------------------------------------------------

        Public Function Get_FA_Fix_AssetOperationType_ID(ByVal RowID_ As Long) As Long
            ' Every single-column reader below follows this pattern. It presets a fallback, opens
            ' its own connection, reads one column of the row with that RowID under READ
            ' UNCOMMITTED and with no company filter, and passes the scalar to GetNumericValue
            ' with -1. Errors go to Err_ and are not rethrown, so -1 can mean either "no value" or
            ' "failed".
            Get_FA_Fix_AssetOperationType_ID = -1


            Dim objSqlConnection_ As New SqlConnection(CnString)
            Dim objDbCommand_ As New SqlCommand

            Try

                Dim Sql_SelectAll_Expression = ""

                ' Setting READ UNCOMMITTED at the start of the batch applies it to the SELECT that
                ' follows on this connection.
                Sql_SelectAll_Expression &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                Sql_SelectAll_Expression &= "SELECT A.FA_Fix_AssetOperationType_ID " & vbCrLf

                Sql_SelectAll_Expression &= "FROM FA_AssetOperation A" & vbCrLf

                Sql_SelectAll_Expression &= "WHERE (A.RowID = @RowID)" & vbCrLf
                Sql_SelectAll_Expression &= "" & vbCrLf


                '------------------------------------------------------------------------
                objSqlConnection_.Open()

                With objDbCommand_
                    .Connection = objSqlConnection_
                    ' CommandTimeout is in seconds, so 2000 allows about 33 minutes, against
                    ' ADO.NET's default of 30 seconds.
                    .CommandTimeout = 2000
                    .CommandType = CommandType.Text
                    .CommandText = Sql_SelectAll_Expression
                    .Parameters.AddWithValue("@RowID", RowID_)
                End With

                ' ExecuteScalar reads the first column of the first row. Since RowID selects a
                ' single row, this is the operation's type, or the -1 fallback.
                Get_FA_Fix_AssetOperationType_ID = WelmeviaValidation.Validating.GetNumericValue(objDbCommand_.ExecuteScalar, -1)

            Catch objException_ As SqlException
                Err_.ErrDesc = objException_.Message
                Err_.ErrNumber = Err.Number & "/" & objException_.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Get_FA_Fix_AssetOperationType_ID"

            Catch objException_ As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Get_FA_Fix_AssetOperationType_ID"

            Finally
                ' The command reference is dropped rather than disposed; the connection is closed
                ' only if Open() succeeded.
                objDbCommand_ = Nothing
                If objSqlConnection_.State = ConnectionState.Open Then
                    objSqlConnection_.Close()
                End If

            End Try

        End Function
        ''' <summary>
        ''' Returns the operation row's group key as Long, or -1 through the preset and the
        ''' GetNumericValue fallback. It reads the operation row, not the asset table.
        ''' </summary>
        Public Function Get_FA_AssetGroup_ID(ByVal RowID_ As Long) As Long
            Get_FA_AssetGroup_ID = -1


            Dim objSqlConnection_ As New SqlConnection(CnString)
            Dim objDbCommand_ As New SqlCommand

            Try

                Dim Sql_SelectAll_Expression = ""

                Sql_SelectAll_Expression &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                Sql_SelectAll_Expression &= "SELECT A.FA_AssetGroup_ID " & vbCrLf

                Sql_SelectAll_Expression &= "FROM FA_AssetOperation A" & vbCrLf

                Sql_SelectAll_Expression &= "WHERE (A.RowID = @RowID)" & vbCrLf
                Sql_SelectAll_Expression &= "" & vbCrLf


                '------------------------------------------------------------------------
                objSqlConnection_.Open()

                With objDbCommand_
                    .Connection = objSqlConnection_
                    .CommandTimeout = 2000
                    .CommandType = CommandType.Text
                    .CommandText = Sql_SelectAll_Expression
                    .Parameters.AddWithValue("@RowID", RowID_)
                End With

                Get_FA_AssetGroup_ID = WelmeviaValidation.Validating.GetNumericValue(objDbCommand_.ExecuteScalar, -1)

            Catch objException_ As SqlException
                Err_.ErrDesc = objException_.Message
                Err_.ErrNumber = Err.Number & "/" & objException_.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Get_FA_AssetGroup_ID"

            Catch objException_ As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Get_FA_AssetGroup_ID"

            Finally
                objDbCommand_ = Nothing
                If objSqlConnection_.State = ConnectionState.Open Then
                    objSqlConnection_.Close()
                End If

            End Try

        End Function
        ''' <summary>
        ''' Returns the place key stored on this operation. -1 is the preset on error and the
        ''' fallback passed to GetNumericValue.
        ''' </summary>
        Public Function Get_FA_AssetPlace_ID(ByVal RowID_ As Long) As Long
            Get_FA_AssetPlace_ID = -1


            Dim objSqlConnection_ As New SqlConnection(CnString)
            Dim objDbCommand_ As New SqlCommand

            Try

                Dim Sql_SelectAll_Expression = ""

                Sql_SelectAll_Expression &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                Sql_SelectAll_Expression &= "SELECT A.FA_AssetPlace_ID " & vbCrLf

                Sql_SelectAll_Expression &= "FROM FA_AssetOperation A" & vbCrLf

                Sql_SelectAll_Expression &= "WHERE (A.RowID = @RowID)" & vbCrLf
                Sql_SelectAll_Expression &= "" & vbCrLf


                '------------------------------------------------------------------------
                objSqlConnection_.Open()

                With objDbCommand_
                    .Connection = objSqlConnection_
                    .CommandTimeout = 2000
                    .CommandType = CommandType.Text
                    .CommandText = Sql_SelectAll_Expression
                    .Parameters.AddWithValue("@RowID", RowID_)
                End With

                Get_FA_AssetPlace_ID = WelmeviaValidation.Validating.GetNumericValue(objDbCommand_.ExecuteScalar, -1)

            Catch objException_ As SqlException
                Err_.ErrDesc = objException_.Message
                Err_.ErrNumber = Err.Number & "/" & objException_.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Get_FA_AssetPlace_ID"

            Catch objException_ As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Get_FA_AssetPlace_ID"

            Finally
                objDbCommand_ = Nothing
                If objSqlConnection_.State = ConnectionState.Open Then
                    objSqlConnection_.Close()
                End If

            End Try

        End Function
        ''' <summary>
        ''' Unlike the Long readers around it, this one returns Integer. That matches the Integer
        ''' filter parameter for the same column in Report_1.
        ''' </summary>
        Public Function Get_FA_Fix_MethodsOfDepreciation_ID(ByVal RowID_ As Long) As Integer
            Get_FA_Fix_MethodsOfDepreciation_ID = -1


            Dim objSqlConnection_ As New SqlConnection(CnString)
            Dim objDbCommand_ As New SqlCommand

            Try

                Dim Sql_SelectAll_Expression = ""

                Sql_SelectAll_Expression &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                Sql_SelectAll_Expression &= "SELECT A.FA_Fix_MethodsOfDepreciation_ID " & vbCrLf

                Sql_SelectAll_Expression &= "FROM FA_AssetOperation A" & vbCrLf

                Sql_SelectAll_Expression &= "WHERE (A.RowID = @RowID)" & vbCrLf
                Sql_SelectAll_Expression &= "" & vbCrLf


                '------------------------------------------------------------------------
                objSqlConnection_.Open()

                With objDbCommand_
                    .Connection = objSqlConnection_
                    .CommandTimeout = 2000
                    .CommandType = CommandType.Text
                    .CommandText = Sql_SelectAll_Expression
                    .Parameters.AddWithValue("@RowID", RowID_)
                End With

                Get_FA_Fix_MethodsOfDepreciation_ID = WelmeviaValidation.Validating.GetNumericValue(objDbCommand_.ExecuteScalar, -1)

            Catch objException_ As SqlException
                Err_.ErrDesc = objException_.Message
                Err_.ErrNumber = Err.Number & "/" & objException_.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Get_FA_Fix_MethodsOfDepreciation_ID"

            Catch objException_ As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Get_FA_Fix_MethodsOfDepreciation_ID"

            Finally
                objDbCommand_ = Nothing
                If objSqlConnection_.State = ConnectionState.Open Then
                    objSqlConnection_.Close()
                End If

            End Try

        End Function
        '-------------------------------------------------
        Public Function Get_FA_Fix_AssetStatus_ID(ByVal RowID_ As Long) As Integer
            ' Reads the status column, which in this class is written only by
            ' Update_FA_Fix_AssetStatus_ID; Insert_ leaves it to the table definition. It returns
            ' Integer, with -1 as preset and fallback.
            Get_FA_Fix_AssetStatus_ID = -1


            Dim objSqlConnection_ As New SqlConnection(CnString)
            Dim objDbCommand_ As New SqlCommand

            Try

                Dim Sql_SelectAll_Expression = ""

                Sql_SelectAll_Expression &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                Sql_SelectAll_Expression &= "SELECT A.FA_Fix_AssetStatus_ID " & vbCrLf

                Sql_SelectAll_Expression &= "FROM FA_AssetOperation A" & vbCrLf

                Sql_SelectAll_Expression &= "WHERE (A.RowID = @RowID)" & vbCrLf
                Sql_SelectAll_Expression &= "" & vbCrLf


                '------------------------------------------------------------------------
                objSqlConnection_.Open()

                With objDbCommand_
                    .Connection = objSqlConnection_
                    .CommandTimeout = 2000
                    .CommandType = CommandType.Text
                    .CommandText = Sql_SelectAll_Expression
                    .Parameters.AddWithValue("@RowID", RowID_)
                End With

                Get_FA_Fix_AssetStatus_ID = WelmeviaValidation.Validating.GetNumericValue(objDbCommand_.ExecuteScalar, -1)

            Catch objException_ As SqlException
                Err_.ErrDesc = objException_.Message
                Err_.ErrNumber = Err.Number & "/" & objException_.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Get_FA_Fix_AssetStatus_ID"

            Catch objException_ As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Get_FA_Fix_AssetStatus_ID"

            Finally
                objDbCommand_ = Nothing
                If objSqlConnection_.State = ConnectionState.Open Then
                    objSqlConnection_.Close()
                End If

            End Try

        End Function
        ''' <summary>
        ''' CanEdit and CanDelete use this reader to find the asset before asking FA_Asset for its
        ''' last operation. A -1 here is passed on to that lookup unchanged.
        ''' </summary>
        Public Function Get_FA_Asset_ID(ByVal RowID_ As Long) As Long
            Get_FA_Asset_ID = -1


            Dim objSqlConnection_ As New SqlConnection(CnString)
            Dim objDbCommand_ As New SqlCommand

            Try

                Dim Sql_SelectAll_Expression = ""

                Sql_SelectAll_Expression &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                Sql_SelectAll_Expression &= "SELECT A.FA_Asset_ID " & vbCrLf

                Sql_SelectAll_Expression &= "FROM FA_AssetOperation A" & vbCrLf

                Sql_SelectAll_Expression &= "WHERE (A.RowID = @RowID)" & vbCrLf
                Sql_SelectAll_Expression &= "" & vbCrLf


                '------------------------------------------------------------------------
                objSqlConnection_.Open()

                With objDbCommand_
                    .Connection = objSqlConnection_
                    .CommandTimeout = 2000
                    .CommandType = CommandType.Text
                    .CommandText = Sql_SelectAll_Expression
                    .Parameters.AddWithValue("@RowID", RowID_)
                End With

                Get_FA_Asset_ID = WelmeviaValidation.Validating.GetNumericValue(objDbCommand_.ExecuteScalar, -1)

            Catch objException_ As SqlException
                Err_.ErrDesc = objException_.Message
                Err_.ErrNumber = Err.Number & "/" & objException_.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Get_FA_Asset_ID"

            Catch objException_ As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Get_FA_Asset_ID"

            Finally
                objDbCommand_ = Nothing
                If objSqlConnection_.State = ConnectionState.Open Then
                    objSqlConnection_.Close()
                End If

            End Try

        End Function
        '-------------------------------------------------
        Public Function Get_FA_AssetClerk_ID(ByVal RowID_ As Long) As Long
            ' Returns the clerk key stored on this operation, not the person behind it. The
            ' queries above resolve that person through two further joins.
            Get_FA_AssetClerk_ID = -1


            Dim objSqlConnection_ As New SqlConnection(CnString)
            Dim objDbCommand_ As New SqlCommand

            Try

                Dim Sql_SelectAll_Expression = ""

                Sql_SelectAll_Expression &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                Sql_SelectAll_Expression &= "SELECT A.FA_AssetClerk_ID " & vbCrLf

                Sql_SelectAll_Expression &= "FROM FA_AssetOperation A" & vbCrLf

                Sql_SelectAll_Expression &= "WHERE (A.RowID = @RowID)" & vbCrLf
                Sql_SelectAll_Expression &= "" & vbCrLf


                '------------------------------------------------------------------------
                objSqlConnection_.Open()

                With objDbCommand_
                    .Connection = objSqlConnection_
                    .CommandTimeout = 2000
                    .CommandType = CommandType.Text
                    .CommandText = Sql_SelectAll_Expression
                    .Parameters.AddWithValue("@RowID", RowID_)
                End With

                Get_FA_AssetClerk_ID = WelmeviaValidation.Validating.GetNumericValue(objDbCommand_.ExecuteScalar, -1)

            Catch objException_ As SqlException
                Err_.ErrDesc = objException_.Message
                Err_.ErrNumber = Err.Number & "/" & objException_.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Get_FA_AssetClerk_ID"

            Catch objException_ As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Get_FA_AssetClerk_ID"

            Finally
                objDbCommand_ = Nothing
                If objSqlConnection_.State = ConnectionState.Open Then
                    objSqlConnection_.Close()
                End If

            End Try

        End Function

        ''' <summary>
        ''' Returns the operation's own person-link key, the value the queries resolve through PFPT
        ''' and P.
        ''' </summary>
        Public Function Get_GN_Person_GN_Fix_PersonType_ID(ByVal RowID_ As Long) As Long
            Get_GN_Person_GN_Fix_PersonType_ID = -1


            Dim objSqlConnection_ As New SqlConnection(CnString)
            Dim objDbCommand_ As New SqlCommand

            Try

                Dim Sql_SelectAll_Expression = ""

                Sql_SelectAll_Expression &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                Sql_SelectAll_Expression &= "SELECT A.GN_Person_GN_Fix_PersonType_ID " & vbCrLf

                Sql_SelectAll_Expression &= "FROM FA_AssetOperation A" & vbCrLf

                Sql_SelectAll_Expression &= "WHERE (A.RowID = @RowID)" & vbCrLf
                Sql_SelectAll_Expression &= "" & vbCrLf


                '------------------------------------------------------------------------
                objSqlConnection_.Open()

                With objDbCommand_
                    .Connection = objSqlConnection_
                    .CommandTimeout = 2000
                    .CommandType = CommandType.Text
                    .CommandText = Sql_SelectAll_Expression
                    .Parameters.AddWithValue("@RowID", RowID_)
                End With

                Get_GN_Person_GN_Fix_PersonType_ID = WelmeviaValidation.Validating.GetNumericValue(objDbCommand_.ExecuteScalar, -1)

            Catch objException_ As SqlException
                Err_.ErrDesc = objException_.Message
                Err_.ErrNumber = Err.Number & "/" & objException_.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Get_GN_Person_GN_Fix_PersonType_ID"

            Catch objException_ As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Get_GN_Person_GN_Fix_PersonType_ID"

            Finally
                objDbCommand_ = Nothing
                If objSqlConnection_.State = ConnectionState.Open Then
                    objSqlConnection_.Close()
                End If

            End Try

        End Function

        ''' <summary>
        ''' Uses GetStringValue with an "" fallback. An exception leaves the preset "", so an empty
        ''' result cannot be told apart from a failed read without checking Err_.
        ''' </summary>
        Public Function Get_RowCode(ByVal RowID_ As Long) As String
            Get_RowCode = ""


            Dim objSqlConnection_ As New SqlConnection(CnString)
            Dim objDbCommand_ As New SqlCommand

            Try

                Dim Sql_SelectAll_Expression = ""

                Sql_SelectAll_Expression &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                Sql_SelectAll_Expression &= "SELECT A.RowCode " & vbCrLf

                Sql_SelectAll_Expression &= "FROM FA_AssetOperation A" & vbCrLf

                Sql_SelectAll_Expression &= "WHERE (A.RowID = @RowID)" & vbCrLf
                Sql_SelectAll_Expression &= "" & vbCrLf


                '------------------------------------------------------------------------
                objSqlConnection_.Open()

                With objDbCommand_
                    .Connection = objSqlConnection_
                    .CommandTimeout = 2000
                    .CommandType = CommandType.Text
                    .CommandText = Sql_SelectAll_Expression
                    .Parameters.AddWithValue("@RowID", RowID_)
                End With

                Get_RowCode = WelmeviaValidation.Validating.GetStringValue(objDbCommand_.ExecuteScalar, "")

            Catch objException_ As SqlException
                Err_.ErrDesc = objException_.Message
                Err_.ErrNumber = Err.Number & "/" & objException_.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Get_RowCode"

            Catch objException_ As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Get_RowCode"

            Finally
                objDbCommand_ = Nothing
                If objSqlConnection_.State = ConnectionState.Open Then
                    objSqlConnection_.Close()
                End If

            End Try

        End Function
        ''' <summary>
        ''' Same string pattern as Get_RowCode, reading RowName from the operation row with "" as
        ''' preset and fallback.
        ''' </summary>
        Public Function Get_RowName(ByVal RowID_ As Long) As String
            Get_RowName = ""


            Dim objSqlConnection_ As New SqlConnection(CnString)
            Dim objDbCommand_ As New SqlCommand

            Try

                Dim Sql_SelectAll_Expression = ""

                Sql_SelectAll_Expression &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                Sql_SelectAll_Expression &= "SELECT A.RowName " & vbCrLf

                Sql_SelectAll_Expression &= "FROM FA_AssetOperation A" & vbCrLf

                Sql_SelectAll_Expression &= "WHERE (A.RowID = @RowID)" & vbCrLf
                Sql_SelectAll_Expression &= "" & vbCrLf


                '------------------------------------------------------------------------
                objSqlConnection_.Open()

                With objDbCommand_
                    .Connection = objSqlConnection_
                    .CommandTimeout = 2000
                    .CommandType = CommandType.Text
                    .CommandText = Sql_SelectAll_Expression
                    .Parameters.AddWithValue("@RowID", RowID_)
                End With

                Get_RowName = WelmeviaValidation.Validating.GetStringValue(objDbCommand_.ExecuteScalar, "")

            Catch objException_ As SqlException
                Err_.ErrDesc = objException_.Message
                Err_.ErrNumber = Err.Number & "/" & objException_.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Get_RowName"

            Catch objException_ As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Get_RowName"

            Finally
                objDbCommand_ = Nothing
                If objSqlConnection_.State = ConnectionState.Open Then
                    objSqlConnection_.Close()
                End If

            End Try

        End Function
        ''' <summary>
        ''' Reads the operation row's own OldPlaque. The asset table's plaque is read separately, as
        ''' FA_Asset_OldPlaque in Report_1.
        ''' </summary>
        Public Function Get_OldPlaque(ByVal RowID_ As Long) As String
            Get_OldPlaque = ""


            Dim objSqlConnection_ As New SqlConnection(CnString)
            Dim objDbCommand_ As New SqlCommand

            Try

                Dim Sql_SelectAll_Expression = ""

                Sql_SelectAll_Expression &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                Sql_SelectAll_Expression &= "SELECT A.OldPlaque " & vbCrLf

                Sql_SelectAll_Expression &= "FROM FA_AssetOperation A" & vbCrLf

                Sql_SelectAll_Expression &= "WHERE (A.RowID = @RowID)" & vbCrLf
                Sql_SelectAll_Expression &= "" & vbCrLf


                '------------------------------------------------------------------------
                objSqlConnection_.Open()

                With objDbCommand_
                    .Connection = objSqlConnection_
                    .CommandTimeout = 2000
                    .CommandType = CommandType.Text
                    .CommandText = Sql_SelectAll_Expression
                    .Parameters.AddWithValue("@RowID", RowID_)
                End With

                Get_OldPlaque = WelmeviaValidation.Validating.GetStringValue(objDbCommand_.ExecuteScalar, "")

            Catch objException_ As SqlException
                Err_.ErrDesc = objException_.Message
                Err_.ErrNumber = Err.Number & "/" & objException_.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Get_OldPlaque"

            Catch objException_ As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Get_OldPlaque"

            Finally
                objDbCommand_ = Nothing
                If objSqlConnection_.State = ConnectionState.Open Then
                    objSqlConnection_.Close()
                End If

            End Try

        End Function
        ''' <summary>
        ''' Returns Decimal with -1 as preset and fallback. If a -1 read here is passed back into
        ''' Insert_, Update_ or Update_2, those methods write NULL for the cost.
        ''' </summary>
        Public Function Get_CostOfTheAsset(ByVal RowID_ As Long) As Decimal
            Get_CostOfTheAsset = -1


            Dim objSqlConnection_ As New SqlConnection(CnString)
            Dim objDbCommand_ As New SqlCommand

            Try

                Dim Sql_SelectAll_Expression = ""

                Sql_SelectAll_Expression &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                Sql_SelectAll_Expression &= "SELECT A.CostOfTheAsset " & vbCrLf

                Sql_SelectAll_Expression &= "FROM FA_AssetOperation A" & vbCrLf

                Sql_SelectAll_Expression &= "WHERE (A.RowID = @RowID)" & vbCrLf
                Sql_SelectAll_Expression &= "" & vbCrLf


                '------------------------------------------------------------------------
                objSqlConnection_.Open()

                With objDbCommand_
                    .Connection = objSqlConnection_
                    .CommandTimeout = 2000
                    .CommandType = CommandType.Text
                    .CommandText = Sql_SelectAll_Expression
                    .Parameters.AddWithValue("@RowID", RowID_)
                End With

                Get_CostOfTheAsset = WelmeviaValidation.Validating.GetNumericValue(objDbCommand_.ExecuteScalar, -1)

            Catch objException_ As SqlException
                Err_.ErrDesc = objException_.Message
                Err_.ErrNumber = Err.Number & "/" & objException_.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Get_CostOfTheAsset"

            Catch objException_ As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Get_CostOfTheAsset"

            Finally
                objDbCommand_ = Nothing
                If objSqlConnection_.State = ConnectionState.Open Then
                    objSqlConnection_.Close()
                End If

            End Try

        End Function
        ''' <summary>
        ''' Reads the residual value stored by Insert_ or Update_. -1 is returned on error or as
        ''' GetNumericValue's fallback.
        ''' </summary>
        Public Function Get_AssetResidualValue(ByVal RowID_ As Long) As Decimal
            Get_AssetResidualValue = -1


            Dim objSqlConnection_ As New SqlConnection(CnString)
            Dim objDbCommand_ As New SqlCommand

            Try

                Dim Sql_SelectAll_Expression = ""

                Sql_SelectAll_Expression &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                Sql_SelectAll_Expression &= "SELECT A.AssetResidualValue " & vbCrLf

                Sql_SelectAll_Expression &= "FROM FA_AssetOperation A" & vbCrLf

                Sql_SelectAll_Expression &= "WHERE (A.RowID = @RowID)" & vbCrLf
                Sql_SelectAll_Expression &= "" & vbCrLf


                '------------------------------------------------------------------------
                objSqlConnection_.Open()

                With objDbCommand_
                    .Connection = objSqlConnection_
                    .CommandTimeout = 2000
                    .CommandType = CommandType.Text
                    .CommandText = Sql_SelectAll_Expression
                    .Parameters.AddWithValue("@RowID", RowID_)
                End With

                Get_AssetResidualValue = WelmeviaValidation.Validating.GetNumericValue(objDbCommand_.ExecuteScalar, -1)

            Catch objException_ As SqlException
                Err_.ErrDesc = objException_.Message
                Err_.ErrNumber = Err.Number & "/" & objException_.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Get_AssetResidualValue"

            Catch objException_ As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Get_AssetResidualValue"

            Finally
                objDbCommand_ = Nothing
                If objSqlConnection_.State = ConnectionState.Open Then
                    objSqlConnection_.Close()
                End If

            End Try

        End Function
        ''' <summary>
        ''' Returns the stored rate as Decimal. No method in this class computes with it, so the
        ''' value comes back exactly as last written.
        ''' </summary>
        Public Function Get_DepreciationRate(ByVal RowID_ As Long) As Decimal
            Get_DepreciationRate = -1


            Dim objSqlConnection_ As New SqlConnection(CnString)
            Dim objDbCommand_ As New SqlCommand

            Try

                Dim Sql_SelectAll_Expression = ""

                Sql_SelectAll_Expression &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                Sql_SelectAll_Expression &= "SELECT A.DepreciationRate " & vbCrLf

                Sql_SelectAll_Expression &= "FROM FA_AssetOperation A" & vbCrLf

                Sql_SelectAll_Expression &= "WHERE (A.RowID = @RowID)" & vbCrLf
                Sql_SelectAll_Expression &= "" & vbCrLf


                '------------------------------------------------------------------------
                objSqlConnection_.Open()

                With objDbCommand_
                    .Connection = objSqlConnection_
                    .CommandTimeout = 2000
                    .CommandType = CommandType.Text
                    .CommandText = Sql_SelectAll_Expression
                    .Parameters.AddWithValue("@RowID", RowID_)
                End With

                Get_DepreciationRate = WelmeviaValidation.Validating.GetNumericValue(objDbCommand_.ExecuteScalar, -1)

            Catch objException_ As SqlException
                Err_.ErrDesc = objException_.Message
                Err_.ErrNumber = Err.Number & "/" & objException_.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Get_DepreciationRate"

            Catch objException_ As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Get_DepreciationRate"

            Finally
                objDbCommand_ = Nothing
                If objSqlConnection_.State = ConnectionState.Open Then
                    objSqlConnection_.Close()
                End If

            End Try

        End Function
        ''' <summary>
        ''' Reads the stored column. After Update_2 this can differ from the accumulated figure that
        ''' call used for the book value, because Update_2 does not write this column.
        ''' </summary>
        Public Function Get_AccumulatedDepreciation(ByVal RowID_ As Long) As Decimal
            Get_AccumulatedDepreciation = -1


            Dim objSqlConnection_ As New SqlConnection(CnString)
            Dim objDbCommand_ As New SqlCommand

            Try

                Dim Sql_SelectAll_Expression = ""

                Sql_SelectAll_Expression &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                Sql_SelectAll_Expression &= "SELECT A.AccumulatedDepreciation " & vbCrLf

                Sql_SelectAll_Expression &= "FROM FA_AssetOperation A" & vbCrLf

                Sql_SelectAll_Expression &= "WHERE (A.RowID = @RowID)" & vbCrLf
                Sql_SelectAll_Expression &= "" & vbCrLf


                '------------------------------------------------------------------------
                objSqlConnection_.Open()

                With objDbCommand_
                    .Connection = objSqlConnection_
                    .CommandTimeout = 2000
                    .CommandType = CommandType.Text
                    .CommandText = Sql_SelectAll_Expression
                    .Parameters.AddWithValue("@RowID", RowID_)
                End With

                Get_AccumulatedDepreciation = WelmeviaValidation.Validating.GetNumericValue(objDbCommand_.ExecuteScalar, -1)

            Catch objException_ As SqlException
                Err_.ErrDesc = objException_.Message
                Err_.ErrNumber = Err.Number & "/" & objException_.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Get_AccumulatedDepreciation"

            Catch objException_ As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Get_AccumulatedDepreciation"

            Finally
                objDbCommand_ = Nothing
                If objSqlConnection_.State = ConnectionState.Open Then
                    objSqlConnection_.Close()
                End If

            End Try

        End Function

        ''' <summary>
        ''' Returns the stored book value rather than recomputing it, so it reflects whichever
        ''' Insert_, Update_ or Update_2 call last wrote it.
        ''' </summary>
        Public Function Get_BookValueOfAsset(ByVal RowID_ As Long) As Decimal
            Get_BookValueOfAsset = -1


            Dim objSqlConnection_ As New SqlConnection(CnString)
            Dim objDbCommand_ As New SqlCommand

            Try

                Dim Sql_SelectAll_Expression = ""

                Sql_SelectAll_Expression &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                Sql_SelectAll_Expression &= "SELECT A.BookValueOfAsset " & vbCrLf

                Sql_SelectAll_Expression &= "FROM FA_AssetOperation A" & vbCrLf

                Sql_SelectAll_Expression &= "WHERE (A.RowID = @RowID)" & vbCrLf
                Sql_SelectAll_Expression &= "" & vbCrLf


                '------------------------------------------------------------------------
                objSqlConnection_.Open()

                With objDbCommand_
                    .Connection = objSqlConnection_
                    .CommandTimeout = 2000
                    .CommandType = CommandType.Text
                    .CommandText = Sql_SelectAll_Expression
                    .Parameters.AddWithValue("@RowID", RowID_)
                End With

                Get_BookValueOfAsset = WelmeviaValidation.Validating.GetNumericValue(objDbCommand_.ExecuteScalar, -1)

            Catch objException_ As SqlException
                Err_.ErrDesc = objException_.Message
                Err_.ErrNumber = Err.Number & "/" & objException_.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Get_BookValueOfAsset"

            Catch objException_ As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Get_BookValueOfAsset"

            Finally
                objDbCommand_ = Nothing
                If objSqlConnection_.State = ConnectionState.Open Then
                    objSqlConnection_.Close()
                End If

            End Try

        End Function

        '-------------------------------------------------------------------------------------------
        Public Function Get_Price1(ByVal RowID_ As Long) As Decimal
            ' Price1 is the only price with a reader here. -1 is returned on error, which matches
            ' the write methods' -1 sentinel for NULL.
            Get_Price1 = -1


            Dim objSqlConnection_ As New SqlConnection(CnString)
            Dim objDbCommand_ As New SqlCommand

            Try

                Dim Sql_SelectAll_Expression = ""

                Sql_SelectAll_Expression &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                Sql_SelectAll_Expression &= "SELECT A.Price1 " & vbCrLf

                Sql_SelectAll_Expression &= "FROM FA_AssetOperation A" & vbCrLf

                Sql_SelectAll_Expression &= "WHERE (A.RowID = @RowID)" & vbCrLf
                Sql_SelectAll_Expression &= "" & vbCrLf


                '------------------------------------------------------------------------
                objSqlConnection_.Open()

                With objDbCommand_
                    .Connection = objSqlConnection_
                    .CommandTimeout = 2000
                    .CommandType = CommandType.Text
                    .CommandText = Sql_SelectAll_Expression
                    .Parameters.AddWithValue("@RowID", RowID_)
                End With

                Get_Price1 = WelmeviaValidation.Validating.GetNumericValue(objDbCommand_.ExecuteScalar, -1)

            Catch objException_ As SqlException
                Err_.ErrDesc = objException_.Message
                Err_.ErrNumber = Err.Number & "/" & objException_.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Get_Price1"

            Catch objException_ As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Get_Price1"

            Finally
                objDbCommand_ = Nothing
                If objSqlConnection_.State = ConnectionState.Open Then
                    objSqlConnection_.Close()
                End If

            End Try

        End Function
        '---------------------------------------------------------------

#End Region

#Region " Get Function For COUNT MAX - FA_AssetOperation "

        ''' <summary>
        ''' Returns the highest RowID among the asset's operations, across all companies and
        ''' activity states. With no operations, MAX yields NULL and the -1 fallback applies; for
        ''' RowIDs 5, 9 and 14 it returns 14.
        ''' </summary>
        Public Function Get_MAX_RowID(ByVal FA_Asset_ID_ As Long) As Long
            Get_MAX_RowID = -1


            Dim objSqlConnection_ As New SqlConnection(CnString)
            Dim objDbCommand_ As New SqlCommand

            Try

                Dim Sql_SelectAll_Expression = ""

                Sql_SelectAll_Expression &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                Sql_SelectAll_Expression &= "SELECT MAX(A.RowID) " & vbCrLf

                Sql_SelectAll_Expression &= "FROM FA_AssetOperation A" & vbCrLf

                Sql_SelectAll_Expression &= "WHERE (A.FA_Asset_ID = @FA_Asset_ID)" & vbCrLf
                Sql_SelectAll_Expression &= "" & vbCrLf


                '------------------------------------------------------------------------
                objSqlConnection_.Open()

                With objDbCommand_
                    .Connection = objSqlConnection_
                    .CommandTimeout = 2000
                    .CommandType = CommandType.Text
                    .CommandText = Sql_SelectAll_Expression
                    .Parameters.AddWithValue("@FA_Asset_ID", FA_Asset_ID_)
                End With

                Get_MAX_RowID = WelmeviaValidation.Validating.GetNumericValue(objDbCommand_.ExecuteScalar, -1)

            Catch objException_ As SqlException
                Err_.ErrDesc = objException_.Message
                Err_.ErrNumber = Err.Number & "/" & objException_.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Get_MAX_RowID"

            Catch objException_ As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Get_MAX_RowID"

            Finally
                objDbCommand_ = Nothing
                If objSqlConnection_.State = ConnectionState.Open Then
                    objSqlConnection_.Close()
                End If

            End Try

        End Function
        ''' <summary>
        ''' Returns the highest RowID below RowID_ for the same asset. For rows 5, 9 and 14, RowID_
        ''' 14 gives 9, and RowID_ 5 finds nothing, so MAX is NULL and -1 is returned.
        ''' </summary>
        Public Function Get_MAX_RowID_Previous(ByVal FA_Asset_ID_ As Long, ByVal RowID_ As Long) As Long
            Get_MAX_RowID_Previous = -1


            Dim objSqlConnection_ As New SqlConnection(CnString)
            Dim objDbCommand_ As New SqlCommand

            Try

                Dim Sql_SelectAll_Expression = ""

                Sql_SelectAll_Expression &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                Sql_SelectAll_Expression &= "SELECT MAX(A.RowID) " & vbCrLf

                Sql_SelectAll_Expression &= "FROM FA_AssetOperation A" & vbCrLf

                Sql_SelectAll_Expression &= "WHERE (A.FA_Asset_ID = @FA_Asset_ID)" & vbCrLf
                ' A strict less-than, so the row passed in is never its own predecessor, even when
                ' RowID_ is not one of the asset's rows.
                Sql_SelectAll_Expression &= "AND (A.RowID < @RowID)" & vbCrLf
                Sql_SelectAll_Expression &= "" & vbCrLf


                '------------------------------------------------------------------------
                objSqlConnection_.Open()

                With objDbCommand_
                    .Connection = objSqlConnection_
                    .CommandTimeout = 2000
                    .CommandType = CommandType.Text
                    .CommandText = Sql_SelectAll_Expression
                    .Parameters.AddWithValue("@FA_Asset_ID", FA_Asset_ID_)
                    .Parameters.AddWithValue("@RowID", RowID_)
                End With

                Get_MAX_RowID_Previous = WelmeviaValidation.Validating.GetNumericValue(objDbCommand_.ExecuteScalar, -1)

            Catch objException_ As SqlException
                Err_.ErrDesc = objException_.Message
                Err_.ErrNumber = Err.Number & "/" & objException_.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Get_MAX_RowID_Previous"

            Catch objException_ As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Get_MAX_RowID_Previous"

            Finally
                objDbCommand_ = Nothing
                If objSqlConnection_.State = ConnectionState.Open Then
                    objSqlConnection_.Close()
                End If

            End Try

        End Function
        ''' <summary>
        ''' Counts all of the asset's operations regardless of company or IsActive. COUNT(*) is
        ''' never NULL, so 0 from the query means none, while the preset 0 also covers a failed
        ''' query.
        ''' </summary>
        Public Function Get_COUNT_RowID(ByVal FA_Asset_ID_ As Long) As Integer
            Get_COUNT_RowID = 0


            Dim objSqlConnection_ As New SqlConnection(CnString)
            Dim objDbCommand_ As New SqlCommand

            Try

                Dim Sql_SelectAll_Expression = ""

                Sql_SelectAll_Expression &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                Sql_SelectAll_Expression &= "SELECT COUNT(*) " & vbCrLf

                Sql_SelectAll_Expression &= "FROM FA_AssetOperation A" & vbCrLf

                Sql_SelectAll_Expression &= "WHERE (A.FA_Asset_ID = @FA_Asset_ID)" & vbCrLf
                Sql_SelectAll_Expression &= "" & vbCrLf


                '------------------------------------------------------------------------
                objSqlConnection_.Open()

                With objDbCommand_
                    .Connection = objSqlConnection_
                    .CommandTimeout = 2000
                    .CommandType = CommandType.Text
                    .CommandText = Sql_SelectAll_Expression
                    .Parameters.AddWithValue("@FA_Asset_ID", FA_Asset_ID_)
                End With

                ' The fallback here is 0, not -1, so a failure reads the same as an asset with no
                ' operations unless Err_ is checked.
                Get_COUNT_RowID = WelmeviaValidation.Validating.GetNumericValue(objDbCommand_.ExecuteScalar, 0)

            Catch objException_ As SqlException
                Err_.ErrDesc = objException_.Message
                Err_.ErrNumber = Err.Number & "/" & objException_.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Get_COUNT_RowID"

            Catch objException_ As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Get_COUNT_RowID"

            Finally
                objDbCommand_ = Nothing
                If objSqlConnection_.State = ConnectionState.Open Then
                    objSqlConnection_.Close()
                End If

            End Try

        End Function
#End Region

#Region " CanEdit And CanDelete "

        ''' <summary>
        ''' CanEdit returns True only when the row exists, is the asset's last operation, and is not
        ''' of the محاسبه_استهلاک_دارایی type. The checks run in that order and the first failure
        ''' sets Err_.ErrDesc. The message is shown only when IsShowErrMsg_ is True.
        ''' </summary>
        Public Function CanEdit(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean

            CanEdit = False

            ' Cleared first so that Err_ afterwards describes only this check. A failing Get_ call
            ' below can still overwrite ErrDesc, because those readers record their own errors.
            Err_.ClearErr()

            ' Select_By_RowID rethrows database errors, so a connection failure here escapes
            ' CanEdit as an exception instead of returning False.
            If Me.Select_By_RowID(RowID_).Rows.Count = 0 Then
                Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
            Else

                ' A new FA_Asset object is created only to ask for the asset's last operation ID.
                Dim FA_Asset_Object_ = New FA_Asset()

                Dim FA_Asset_ID_ = Get_FA_Asset_ID(RowID_)

                ' If Get_FA_AssetOperation_ID_Last returns 14 for the asset, editing row 9 is
                ' refused here, and only row 14 goes on to the type check.
                If RowID_ <> FA_Asset_Object_.Get_FA_AssetOperation_ID_Last(FA_Asset_ID_) Then
                    Err_.ErrDesc = "امکان ویرایش وجود ندارد" & vbCrLf & vbCrLf & "عملیات دارایی باید آخرین عملیات باشد، تا امکان ویرایش وجود داشته باشد"

                ElseIf Get_FA_Fix_AssetOperationType_ID(RowID_) = ERP_Common.Enums.FA_Fix_AssetOperationType.محاسبه_استهلاک_دارایی Then
                    ' The Long result of Get_FA_Fix_AssetOperationType_ID is compared numerically
                    ' with the enum member. A -1 from a failed read matches this only if the enum
                    ' member also equals -1.
                    Err_.ErrDesc = "امکان ویرایش وجود ندارد" & vbCrLf & vbCrLf & "امکان ویرایش نوع محاسبه استهلاک دارایی وجود ندارد"
                Else
                    CanEdit = True
                End If
            End If

            ' The message is shown only on request, but Err_.ErrDesc stays set either way, so a
            ' silent caller can still read the reason.
            If CanEdit = False And IsShowErrMsg_ = True Then
                Err_.MsgErr()
            End If

        End Function

        ''' <summary>
        ''' CanDelete applies the same existence and last-operation checks as CanEdit, then refuses
        ''' both the ثبت_اولیه_دارایی and the محاسبه_استهلاک_دارایی types. Delete_ does not call it,
        ''' so callers must.
        ''' </summary>
        Public Function CanDelete(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean

            CanDelete = False

            ' Reset before any check, as in CanEdit, so a reason left by an earlier call is not
            ' reported again.
            Err_.ClearErr()

            ' As in CanEdit, a database error in Select_By_RowID propagates out of this method as
            ' an exception.
            If Me.Select_By_RowID(RowID_).Rows.Count = 0 Then
                Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
            Else

                Dim FA_Asset_Object_ = New FA_Asset()

                Dim FA_Asset_ID_ = Get_FA_Asset_ID(RowID_)

                ' Only the asset's latest operation can be deleted. Once it is gone, the previous
                ' one becomes the last, so operations can be removed one by one from the newest
                ' backwards.
                If RowID_ <> FA_Asset_Object_.Get_FA_AssetOperation_ID_Last(FA_Asset_ID_) Then
                    Err_.ErrDesc = "امکان حذف وجود ندارد" & vbCrLf & vbCrLf & "عملیات دارایی باید آخرین عملیات باشد، تا امکان حذف وجود داشته باشد"

                ElseIf Get_FA_Fix_AssetOperationType_ID(RowID_) = ERP_Common.Enums.FA_Fix_AssetOperationType.ثبت_اولیه_دارایی Then
                    ' Each ElseIf calls Get_FA_Fix_AssetOperationType_ID again, so the two type
                    ' checks are two separate queries that can each record an error in Err_.
                    Err_.ErrDesc = "امکان حذف وجود ندارد" & vbCrLf & vbCrLf & "امکان حذف نوع ثبت اولیه دارایی وجود ندارد، برای حذف این عملیات باید دارایی را حذف کنید"

                ElseIf Get_FA_Fix_AssetOperationType_ID(RowID_) = ERP_Common.Enums.FA_Fix_AssetOperationType.محاسبه_استهلاک_دارایی Then
                    ' Both refused types are checked only after the last-operation test has
                    ' passed, so a non-last row is always reported with the last-operation
                    ' message.
                    Err_.ErrDesc = "امکان حذف وجود ندارد" & vbCrLf & vbCrLf & "امکان حذف نوع محاسبه استهلاک دارایی وجود ندارد، برای حذف این عملیات باید سند استهلاک مربوطه را حذف کنید"

                Else
                    ' Reached only when the row exists, is the asset's last operation, and has
                    ' neither refused type.
                    CanDelete = True
                End If

            End If

            ' As in CanEdit, Err_.MsgErr is called only when deletion is refused and the caller
            ' asked for the message; the reason remains in Err_ either way.
            If CanDelete = False And IsShowErrMsg_ = True Then
                Err_.MsgErr()
            End If

        End Function

#End Region

    End Class
End Namespace
