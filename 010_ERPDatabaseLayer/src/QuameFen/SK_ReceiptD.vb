Imports ERP_Common

Namespace QuameFen
''' <summary>
''' Reads and writes rows of the SK_ReceiptD table, each row tied to a header row in SK_ReceiptH
''' through SK_ReceiptH_ID. Insert_, the Update_ methods, Update_SummurizeInHeader and Delete_ run
''' on the Connection and Transaction the caller assigns, so several writes can share one
''' transaction. They return False and record the error in PublicVariables.Err_ instead of throwing.
''' The Select_, Get_ and IsUnique_ methods each open their own connection from
''' PublicVariables.CnString and take no part in that transaction.
''' </summary>
Public Class SK_ReceiptD

#Region "Members"

    ''' <summary>
    ''' Prefix joined with the method name into PublicVariables.Err_.ErrRutine, so a recorded error
    ''' names the class and routine that caught it.
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.QuameFen.SK_ReceiptD."

#End Region

#Region "Properties"

    ''' <summary>
    ''' Used as Cmd_.Transaction by every write method, and Nothing after the parameterless
    ''' constructor until the Transaction property is set. SqlClient requires it to belong to
    ''' Connection_ when one is given. It must also be given whenever Connection_ has a local
    ''' transaction open, otherwise the command throws.
    ''' </summary>
    Private Transaction_ As SqlClient.SqlTransaction
    ''' <summary>
    ''' Connection for Insert_, the Update_ methods, Update_SummurizeInHeader and Delete_. None of
    ''' them opens it, so it must already be open. The read methods ignore it.
    ''' </summary>
    Private Connection_ As SqlClient.SqlConnection

    ''' <summary>
    ''' Lets a caller start or switch the transaction after construction. Each write reads
    ''' Transaction_ when it builds its command, so the next call picks up the new value.
    ''' </summary>
    Public Property Transaction As SqlClient.SqlTransaction
        Get
            Return Transaction_
        End Get
        Set(value As SqlClient.SqlTransaction)
            Transaction_ = value
        End Set
    End Property

    ''' <summary>
    ''' Same late binding as Transaction. Assigning a different connection here also requires a
    ''' matching Transaction before the next write.
    ''' </summary>
    Public Property Connection As SqlClient.SqlConnection
        Get
            Return Connection_
        End Get
        Set(value As SqlClient.SqlConnection)
            Connection_ = value
        End Set
    End Property

#End Region

#Region "Constructor"

    ''' <summary>
    ''' Binds the instance to a transaction and connection that the caller owns. This class never
    ''' commits, rolls back, closes or disposes them, so the caller decides the outcome of the whole
    ''' batch.
    ''' </summary>
    Public Sub New(_Transaction As SqlClient.SqlTransaction, _Connection As SqlClient.SqlConnection)
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub

    ''' <summary>
    ''' Leaves Connection_ and Transaction_ as Nothing, which is enough for the read, lookup and
    ''' check methods. A write made before Connection is set fails inside its Try and returns False
    ''' with the error recorded.
    ''' </summary>
    Public Sub New()

    End Sub

#End Region

#Region "Instance Methods"

    ''' <summary>
    ''' Adds one detail row under header SK_ReceiptH_ID_ and returns True when the INSERT affects at
    ''' least one row. Reference arguments typed Object take -1 to mean no reference. Four of the
    ''' FDate arguments are each stored twice, once as given and once converted. Company, inserting
    ''' user and insert date and time come from shared state, and IsTransfered always starts False.
    ''' Errors are recorded in PublicVariables.Err_ and give False rather than an exception.
    ''' </summary>
    Public Function Insert_(SK_ReceiptH_ID_ As Long _
        , GN_Person_GN_Fix_PersonType_ID_Certificate_ As Object _
        , SK_Fix_UrgencyType_ID_ As Integer _
        , SC_UserInfo_ID_Transferee_ As Object _
        , SK_Laboratory_ID_ As Object _
        , ItemNo_ As String _
        , ItemName_ As String _
        , ItemSerial_ As String _
        , ItemModel_ As String _
        , ItemCode_ As String _
        , ItemManufacturer_ As String _
        , Calibration_ As Boolean _
        , Repair_ As Boolean _
        , Test_ As Boolean _
        , HasDueDate_ As Boolean _
        , ApproximateFDateOfReturnItem_ As String _
        , ScopeOfWork_ As String _
        , CustomerRequest_ As String _
        , GN_Person_GN_Fix_PersonType_ID_Contractor_ As Object _
        , IsOutsourc_ As Boolean _
        , OutsourcingDesc_ As String _
        , OutsourcingFDate_ As String _
        , OutsourcingApproximateFDateOfReturn_ As String _
        , OutsourcingDeliveredFDate_ As String _
        , IsAssignedToSpecialist_ As Boolean _
        , AssignedToSpecialistFDate_ As String _
        , SpecialistDesc_ As String _
        , SK_Specialist_ID_ As Object _
        , WorkPerformedByTheLaboratory_ As String _
        , IsDelivered_ As Boolean _
        , DeliverFDate_ As String _
        , DeliverDesc_ As String _
        , Belongings_ As String _
        , RowDesc_ As String _
        , UniqueIdentifierValue_ As String _
        ) As Boolean

        ' Stays False unless ExecuteNonQuery reports a row, so every failure path, caught or not,
        ' returns False.
        Dim Result_ As Boolean = False
        ' Created up front so the Finally block always has a command to dispose, even when an
        ' exception occurs before the builder returns its own command.
        Dim Cmd_ As New SqlClient.SqlCommand

        ' Everything from the sentinel conversion to execution sits inside the Try. A reference
        ' argument that cannot be compared with -1, such as non-numeric text, raises an exception
        ' that is caught and recorded like a database error.
        Try

            ' Each -1 becomes DBNull.Value, so the column is written as NULL; the parameters are
            ' Object so they can hold DBNull. Any other value, including 0, is written as given.
            ' Example: SK_Laboratory_ID_ = -1 stores NULL and joins as a NULL laboratory name in
            ' the selects, while SK_Laboratory_ID_ = 7 stores 7.
            If SC_UserInfo_ID_Transferee_ = -1 Then SC_UserInfo_ID_Transferee_ = DBNull.Value
            If GN_Person_GN_Fix_PersonType_ID_Contractor_ = -1 Then GN_Person_GN_Fix_PersonType_ID_Contractor_ = DBNull.Value
            If SK_Specialist_ID_ = -1 Then SK_Specialist_ID_ = DBNull.Value
            If SK_Laboratory_ID_ = -1 Then SK_Laboratory_ID_ = DBNull.Value
            If GN_Person_GN_Fix_PersonType_ID_Certificate_ = -1 Then GN_Person_GN_Fix_PersonType_ID_Certificate_ = DBNull.Value

            ' Each of these four FDate strings is passed to MiladiDate_YYYY_MM_DD, and the result
            ' goes into the matching column without the F, so both columns of a pair come from one
            ' input. AssignedToSpecialistFDate_ and DeliverFDate_ are stored only as given, with
            ' no converted twin.
            Dim ApproximateDateOfReturnItem_ As String = ERP_Common.Common.Common.MiladiDate_YYYY_MM_DD(ApproximateFDateOfReturnItem_)
            Dim OutsourcingDate_ As String = ERP_Common.Common.Common.MiladiDate_YYYY_MM_DD(OutsourcingFDate_)
            Dim OutsourcingApproximateDateOfReturn_ As String = ERP_Common.Common.Common.MiladiDate_YYYY_MM_DD(OutsourcingApproximateFDateOfReturn_)
            Dim OutsourcingDeliveredDate_ As String = ERP_Common.Common.Common.MiladiDate_YYYY_MM_DD(OutsourcingDeliveredFDate_)

            ' This time string is the value placed in the OutsourcingFTime column (26th entry of
            ' both arrays), whether or not IsOutsourc_ is True.
            Dim ServerDateTime_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()

            ' Company and inserting user come from the logged-in session in
            ' ERP_Common.PublicVariables, not from arguments. A row is therefore always filed
            ' under the current company, the same value the selects filter on.
            Dim GN_Company_ID_ As Integer = ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID
            Dim InsertedBy_ As Integer = ERP_Common.PublicVariables.CurrentUserInfo_.RowID
            ' Insert date and time are taken on the client through WelmeviaLibrary, so they follow
            ' the client clock rather than the server clock.
            Dim FDateInsert_ As String = WelmeviaLibrary.FarsiDate.strFarsiDate
            Dim FTimeInsert_ As String = WelmeviaLibrary.Common.Common.MyFormatTime
            ' New rows always start with IsTransfered False. Select_For_SendToLabratory,
            ' Select_For_CertificateH, Select_For_SaleInvoiceD and Select_Report all require that
            ' state.
            Dim IsTransfered_ As Boolean = False

            ' Column names taken from the Table Fields constants. Build_Insert_Command pairs them
            ' with FieldValue_ by position, so both arrays must keep the same length, 45 entries,
            ' and the same order. Adding a column means adding its constant here and its value at
            ' the same index below.
            Dim FieldName_() As Object = {GN_Company_ID _
                                          , SK_ReceiptH_ID _
                                          , SC_UserInfo_ID_Transferee _
                                          , SK_Fix_UrgencyType_ID _
                                          , SK_Laboratory_ID _
                                          , ItemNo _
                                          , ItemName _
                                          , ItemSerial _
                                          , ItemModel _
                                          , ItemCode _
                                          , ItemManufacturer _
                                          , GN_Person_GN_Fix_PersonType_ID_Certificate _
                                          , Calibration _
                                          , Repair _
                                          , Test _
                                          , ApproximateFDateOfReturnItem _
                                          , ApproximateDateOfReturnItem _
                                          , ScopeOfWork _
                                          , CustomerRequest _
                                          , Belongings _
                                          , GN_Person_GN_Fix_PersonType_ID_Contractor _
                                          , OutsourcingDesc _
                                          , OutsourcingFDate _
                                          , IsOutsourc _
                                          , OutsourcingDate _
                                          , OutsourcingFTime _
                                          , OutsourcingApproximateFDateOfReturn _
                                          , OutsourcingApproximateDateOfReturn _
                                          , OutsourcingDeliveredFDate _
                                          , OutsourcingDeliveredDate _
                                          , IsAssignedToSpecialist _
                                          , AssignedToSpecialistFDate _
                                          , SK_Specialist_ID _
                                          , SpecialistDesc _
                                          , WorkPerformedByTheLaboratory _
                                          , IsDelivered _
                                          , DeliverFDate _
                                          , DeliverDesc _
                                          , HasDueDate _
                                          , RowDesc _
                                          , InsertedBy _
                                          , FDateInsert _
                                          , FTimeInsert _
                                          , UniqueIdentifierValue _
                                          , IsTransfered _
                                          }

            ' Values in the same order as FieldName_. A value moved out of step would be written
            ' into the neighbouring column, and nothing in this method would report it.
            Dim FieldValue_() As Object = {GN_Company_ID_ _
                                           , SK_ReceiptH_ID_ _
                                           , SC_UserInfo_ID_Transferee_ _
                                           , SK_Fix_UrgencyType_ID_ _
                                           , SK_Laboratory_ID_ _
                                           , ItemNo_ _
                                           , ItemName_ _
                                           , ItemSerial_ _
                                           , ItemModel_ _
                                           , ItemCode_ _
                                           , ItemManufacturer_ _
                                           , GN_Person_GN_Fix_PersonType_ID_Certificate_ _
                                           , Calibration_ _
                                           , Repair_ _
                                           , Test_ _
                                           , ApproximateFDateOfReturnItem_ _
                                           , ApproximateDateOfReturnItem_ _
                                           , ScopeOfWork_ _
                                           , CustomerRequest_ _
                                           , Belongings_ _
                                           , GN_Person_GN_Fix_PersonType_ID_Contractor_ _
                                           , OutsourcingDesc_ _
                                           , OutsourcingFDate_ _
                                           , IsOutsourc_ _
                                           , OutsourcingDate_ _
                                           , ServerDateTime_ _
                                           , OutsourcingApproximateFDateOfReturn_ _
                                           , OutsourcingApproximateDateOfReturn_ _
                                           , OutsourcingDeliveredFDate_ _
                                           , OutsourcingDeliveredDate_ _
                                           , IsAssignedToSpecialist_ _
                                           , AssignedToSpecialistFDate_ _
                                           , SK_Specialist_ID_ _
                                           , SpecialistDesc_ _
                                           , WorkPerformedByTheLaboratory_ _
                                           , IsDelivered_ _
                                           , DeliverFDate_ _
                                           , DeliverDesc_ _
                                           , HasDueDate_ _
                                           , RowDesc_ _
                                           , InsertedBy_ _
                                           , FDateInsert_ _
                                           , FTimeInsert_ _
                                           , UniqueIdentifierValue_ _
                                           , IsTransfered_ _
                                           }

            ' The builder receives only the table name and the two arrays. Connection and
            ' transaction are attached afterwards, which is what makes the insert part of the
            ' caller's transaction.
            Cmd_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Insert_Command(TableName_, FieldName_, FieldValue_)
            ' Both are set after the builder returns. A Transaction_ opened on a different
            ' connection makes ExecuteNonQuery throw, and the catch below turns that into False.
            Cmd_.Connection = Connection_
            Cmd_.Transaction = Transaction_

            ' Success means at least one affected row. A count of 0 leaves Result_ False without
            ' anything recorded in Err_, so callers cannot tell it apart from an error by Err_
            ' alone.
            If Cmd_.ExecuteNonQuery() > 0 Then

                Result_ = True

            End If

        Catch ex As SqlClient.SqlException
            ' The error is swallowed: details go to PublicVariables.Err_ and the method returns
            ' False, so callers must check the result and read Err_ to learn the cause. For SQL
            ' errors the number field joins Err.Number and the SqlException ErrorCode with a
            ' slash.
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Insert_"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Insert_"
        Finally
            ' Disposes whatever Cmd_ refers to at this point: the built command after a successful
            ' build, or the initial empty one otherwise. The caller's connection is left open.
            Cmd_.Dispose()
        End Try

        Return Result_

    End Function

    ''' <summary>
    ''' Overwrites the editable columns of the row with RowID_ and returns True when the UPDATE
    ''' touches at least one row. A RowID with no row gives False without an error in Err_.
    ''' GN_Company_ID, SK_ReceiptH_ID, OutsourcingFTime, InsertedBy, the insert date and time,
    ''' UniqueIdentifierValue and IsTransfered are not in the column list, so an edit cannot move a
    ''' detail to another header or change its transfer state.
    ''' </summary>
    Public Function Update_(RowID_ As Long _
        , GN_Person_GN_Fix_PersonType_ID_Certificate_ As Object _
        , SK_Fix_UrgencyType_ID_ As Integer _
        , SC_UserInfo_ID_Transferee_ As Object _
        , SK_Laboratory_ID_ As Object _
        , ItemNo_ As String _
        , ItemName_ As String _
        , ItemSerial_ As String _
        , ItemModel_ As String _
        , ItemCode_ As String _
        , ItemManufacturer_ As String _
        , Calibration_ As Boolean _
        , Repair_ As Boolean _
        , Test_ As Boolean _
        , HasDueDate_ As Boolean _
        , ApproximateFDateOfReturnItem_ As String _
        , ScopeOfWork_ As String _
        , CustomerRequest_ As String _
        , GN_Person_GN_Fix_PersonType_ID_Contractor_ As Object _
        , IsOutsourc_ As Boolean _
        , OutsourcingDesc_ As String _
        , OutsourcingFDate_ As String _
        , OutsourcingApproximateFDateOfReturn_ As String _
        , OutsourcingDeliveredFDate_ As String _
        , IsAssignedToSpecialist_ As Boolean _
        , AssignedToSpecialistFDate_ As String _
        , SpecialistDesc_ As String _
        , SK_Specialist_ID_ As Object _
        , WorkPerformedByTheLaboratory_ As String _
        , IsDelivered_ As Boolean _
        , DeliverFDate_ As String _
        , DeliverDesc_ As String _
        , Belongings_ As String _
        , RowDesc_ As String _
        ) As Boolean

        Dim Result_ As Boolean = False
        ' Placeholder only; it is replaced by the builder's command before execution and disposed
        ' in Finally either way.
        Dim Cmd_ As New SqlClient.SqlCommand

        Try

            ' Same -1 sentinel as in Insert_. Each of these five references becomes NULL when -1
            ' is passed, so the full set must be resent on every edit, not just the changed ones.
            If SC_UserInfo_ID_Transferee_ = -1 Then SC_UserInfo_ID_Transferee_ = DBNull.Value
            If GN_Person_GN_Fix_PersonType_ID_Contractor_ = -1 Then GN_Person_GN_Fix_PersonType_ID_Contractor_ = DBNull.Value
            If SK_Specialist_ID_ = -1 Then SK_Specialist_ID_ = DBNull.Value
            If SK_Laboratory_ID_ = -1 Then SK_Laboratory_ID_ = DBNull.Value
            If GN_Person_GN_Fix_PersonType_ID_Certificate_ = -1 Then GN_Person_GN_Fix_PersonType_ID_Certificate_ = DBNull.Value

            ' Recomputed on every edit, so a changed FDate argument updates both columns of its
            ' pair together and they cannot drift apart.
            Dim ApproximateDateOfReturnItem_ As String = ERP_Common.Common.Common.MiladiDate_YYYY_MM_DD(ApproximateFDateOfReturnItem_)
            Dim OutsourcingDate_ As String = ERP_Common.Common.Common.MiladiDate_YYYY_MM_DD(OutsourcingFDate_)
            Dim OutsourcingApproximateDateOfReturn_ As String = ERP_Common.Common.Common.MiladiDate_YYYY_MM_DD(OutsourcingApproximateFDateOfReturn_)
            Dim OutsourcingDeliveredDate_ As String = ERP_Common.Common.Common.MiladiDate_YYYY_MM_DD(OutsourcingDeliveredFDate_)

            ' Audit columns for the update: user, client date and time, and the two server-side
            ' expressions defined next.
            Dim UpdatedBy_ As Integer = ERP_Common.PublicVariables.CurrentUserInfo_.RowID
            Dim FDateUpdate_ As String = WelmeviaLibrary.FarsiDate.strFarsiDate
            Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()
            ' The string carries a marker followed by an SQL expression. GETDATE() stamps the
            ' server time. RowUpdateVersion + 1 refers to the row's current version, so a row at
            ' version 3 is written as 4 by each call that includes it.
            Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
            Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

            ' 42 names here, matched by position with FieldValue_. The last five are the audit
            ' columns shared with the other update methods.
            Dim FieldName_() As Object = {SC_UserInfo_ID_Transferee _
                                          , SK_Fix_UrgencyType_ID _
                                          , SK_Laboratory_ID _
                                          , ItemNo _
                                          , ItemName _
                                          , ItemSerial _
                                          , ItemModel _
                                          , ItemCode _
                                          , ItemManufacturer _
                                          , GN_Person_GN_Fix_PersonType_ID_Certificate _
                                          , Calibration _
                                          , Repair _
                                          , Test _
                                          , ApproximateFDateOfReturnItem _
                                          , ApproximateDateOfReturnItem _
                                          , ScopeOfWork _
                                          , CustomerRequest _
                                          , Belongings _
                                          , GN_Person_GN_Fix_PersonType_ID_Contractor _
                                          , OutsourcingDesc _
                                          , OutsourcingFDate _
                                          , IsOutsourc _
                                          , OutsourcingDate _
                                          , OutsourcingApproximateFDateOfReturn _
                                          , OutsourcingApproximateDateOfReturn _
                                          , OutsourcingDeliveredFDate _
                                          , OutsourcingDeliveredDate _
                                          , IsAssignedToSpecialist _
                                          , AssignedToSpecialistFDate _
                                          , SK_Specialist_ID _
                                          , SpecialistDesc _
                                          , WorkPerformedByTheLaboratory _
                                          , IsDelivered _
                                          , DeliverFDate _
                                          , DeliverDesc _
                                          , HasDueDate _
                                          , RowDesc _
                                          , UpdatedBy _
                                          , FDateUpdate _
                                          , FTimeUpdate _
                                          , UpdateServerDateTime _
                                          , RowUpdateVersion _
                                          }

            Dim FieldValue_() As Object = {SC_UserInfo_ID_Transferee_ _
                                           , SK_Fix_UrgencyType_ID_ _
                                           , SK_Laboratory_ID_ _
                                           , ItemNo_ _
                                           , ItemName_ _
                                           , ItemSerial_ _
                                           , ItemModel_ _
                                           , ItemCode_ _
                                           , ItemManufacturer_ _
                                           , GN_Person_GN_Fix_PersonType_ID_Certificate_ _
                                           , Calibration_ _
                                           , Repair_ _
                                           , Test_ _
                                           , ApproximateFDateOfReturnItem_ _
                                           , ApproximateDateOfReturnItem_ _
                                           , ScopeOfWork_ _
                                           , CustomerRequest_ _
                                           , Belongings_ _
                                           , GN_Person_GN_Fix_PersonType_ID_Contractor_ _
                                           , OutsourcingDesc_ _
                                           , OutsourcingFDate_ _
                                           , IsOutsourc_ _
                                           , OutsourcingDate_ _
                                           , OutsourcingApproximateFDateOfReturn_ _
                                           , OutsourcingApproximateDateOfReturn_ _
                                           , OutsourcingDeliveredFDate_ _
                                           , OutsourcingDeliveredDate_ _
                                           , IsAssignedToSpecialist_ _
                                           , AssignedToSpecialistFDate_ _
                                           , SK_Specialist_ID_ _
                                           , SpecialistDesc_ _
                                           , WorkPerformedByTheLaboratory_ _
                                           , IsDelivered_ _
                                           , DeliverFDate_ _
                                           , DeliverDesc_ _
                                           , HasDueDate_ _
                                           , RowDesc_ _
                                           , UpdatedBy_ _
                                           , FDateUpdate_ _
                                           , FTimeUpdate_ _
                                           , UpdateServerDateTime_ _
                                           , RowUpdateVersion_ _
                                           }

            ' The condition text refers to @RowID, but the builder gets no value for it. The
            ' command cannot run until the parameter is added below.
            Cmd_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, FieldName_, FieldValue_, "(RowID = @RowID)")
            Cmd_.Connection = Connection_
            Cmd_.Transaction = Transaction_
            ' RowID_ is bound as a parameter rather than joined into the condition text, so the
            ' same condition string serves every row.
            Cmd_.Parameters.AddWithValue("@RowID", RowID_)

            If Cmd_.ExecuteNonQuery() > 0 Then

                Result_ = True

            End If

        Catch ex As SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_"
        Finally
            Cmd_.Dispose()
        End Try

        Return Result_

    End Function

    ''' <summary>
    ''' Recounts the detail rows of one header and writes the count into SK_ReceiptH.CountDetail in
    ''' a single batch. It runs on Connection_ and Transaction_, so when it is called after Insert_
    ''' or Delete_ in the same transaction, the count includes those uncommitted changes. Calling it
    ''' before them would store the old count.
    ''' </summary>
    Public Function Update_SummurizeInHeader(SK_ReceiptH_ID_ As Long) As Boolean

        Dim Result_ As Boolean = False
        Dim Cmd_ As New SqlClient.SqlCommand

        Try

            Dim SqlStr_ As String = ""
            ' @CountDetail starts at 0. COUNT(*) always returns one row, so a header with no
            ' details gets 0. The count is not restricted by GN_Company_ID.
            SqlStr_ &= "DECLARE @CountDetail AS INT = 0" + vbCrLf
            SqlStr_ &= "" + vbCrLf
            SqlStr_ &= "SELECT @CountDetail = COUNT(*)" + vbCrLf
            SqlStr_ &= "FROM dbo.SK_ReceiptD A" + vbCrLf
            SqlStr_ &= "WHERE (A.SK_ReceiptH_ID = @SK_ReceiptH_ID)" + vbCrLf
            SqlStr_ &= "" + vbCrLf
            SqlStr_ &= "" + vbCrLf
            ' The header row is found by its RowID, which is the value the details carry in
            ' SK_ReceiptH_ID, so one parameter serves both statements.
            SqlStr_ &= "UPDATE dbo.SK_ReceiptH" + vbCrLf
            SqlStr_ &= "SET CountDetail = @CountDetail" + vbCrLf
            SqlStr_ &= "WHERE (RowID = @SK_ReceiptH_ID)" + vbCrLf

            Cmd_.Connection = Connection_
            Cmd_.Transaction = Transaction_
            ' 300 seconds, ten times the provider default of 30, for a batch that counts and
            ' updates in one round trip.
            Cmd_.CommandTimeout = 300
            Cmd_.CommandText = SqlStr_

            ' The single parameter is read twice in the batch: once in the count and once in the
            ' header's WHERE clause.
            Cmd_.Parameters.AddWithValue("@SK_ReceiptH_ID", SK_ReceiptH_ID_)

            ' The affected-row count is not checked. A header ID with no row updates nothing and
            ' the method still returns True.
            Cmd_.ExecuteNonQuery()

            Result_ = True

        Catch Exp_ As SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = Exp_.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & Exp_.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_SummurizeInHeader"
        Catch Exp_ As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_SummurizeInHeader"
        Finally
            Cmd_.Dispose()
        End Try

        Return Result_

    End Function

    ''' <summary>
    ''' Changes only the specialist assignment columns and the audit columns of one row, and returns
    ''' True only when a row with RowID_ was updated. AssignedToSpecialistFDate_ is stored as given,
    ''' without a converted twin, as in Insert_.
    ''' </summary>
    Public Function Update_SK_Specialist_ID(RowID_ As Long _
        , IsAssignedToSpecialist_ As Boolean _
        , AssignedToSpecialistFDate_ As String _
        , SK_Specialist_ID_ As Object _
        ) As Boolean

        Dim Result_ As Boolean = False
        Dim Cmd_ As New SqlClient.SqlCommand

        Try

            ' In this method, only the specialist reference goes through the -1 to NULL
            ' conversion.
            If SK_Specialist_ID_ = -1 Then SK_Specialist_ID_ = DBNull.Value

            Dim UpdatedBy_ As Integer = ERP_Common.PublicVariables.CurrentUserInfo_.RowID
            Dim FDateUpdate_ As String = WelmeviaLibrary.FarsiDate.strFarsiDate
            Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()
            Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
            Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

            ' Eight names, paired by position with the eight values below. The first three are the
            ' assignment columns and the rest are audit columns.
            Dim FieldName_() As Object = {IsAssignedToSpecialist _
                                          , SK_Specialist_ID _
                                          , AssignedToSpecialistFDate _
                                          , UpdatedBy _
                                          , FDateUpdate _
                                          , FTimeUpdate _
                                          , UpdateServerDateTime _
                                          , RowUpdateVersion _
                                          }

            ' IsAssignedToSpecialist_ and SK_Specialist_ID_ are stored independently. For example,
            ' True together with -1 stores an assigned row with a NULL specialist, and
            ' Select_For_CertificateH would then offer it.
            Dim FieldValue_() As Object = {IsAssignedToSpecialist_ _
                                           , SK_Specialist_ID_ _
                                           , AssignedToSpecialistFDate_ _
                                           , UpdatedBy_ _
                                           , FDateUpdate_ _
                                           , FTimeUpdate_ _
                                           , UpdateServerDateTime_ _
                                           , RowUpdateVersion_ _
                                           }

            ' As in Update_, the row is chosen by @RowID, whose value is added after the builder
            ' returns.
            Cmd_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, FieldName_, FieldValue_, "(RowID = @RowID)")
            Cmd_.Connection = Connection_
            Cmd_.Transaction = Transaction_
            Cmd_.Parameters.AddWithValue("@RowID", RowID_)

            If Cmd_.ExecuteNonQuery() > 0 Then

                Result_ = True

            End If

        Catch ex As SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_"
        Finally
            Cmd_.Dispose()
        End Try

        Return Result_

    End Function

    ''' <summary>
    ''' Rewrites the item description columns and the specialist of one row, plus the audit columns.
    ''' Every workflow flag and date is left unchanged. Returns True only when the UPDATE affects a
    ''' row.
    ''' </summary>
    Public Function Update_InCertificatePage_(RowID_ As Long _
        , ItemName_ As String _
        , ItemSerial_ As String _
        , ItemModel_ As String _
        , ItemCode_ As String _
        , ItemManufacturer_ As String _
        , SK_Specialist_ID_ As Object _
        ) As Boolean

        Dim Result_ As Boolean = False
        Dim Cmd_ As New SqlClient.SqlCommand

        Try

            ' A -1 specialist clears the reference to NULL. IsAssignedToSpecialist is not touched,
            ' so clearing the specialist here leaves the row's assignment flag as it was.
            If SK_Specialist_ID_ = -1 Then SK_Specialist_ID_ = DBNull.Value

            Dim UpdatedBy_ As Integer = ERP_Common.PublicVariables.CurrentUserInfo_.RowID
            Dim FDateUpdate_ As String = WelmeviaLibrary.FarsiDate.strFarsiDate
            Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()
            Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
            Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

            ' Eleven names: five item columns, the specialist, then the five audit columns. The
            ' value array below must keep this order.
            Dim FieldName_() As Object = {ItemName _
                                          , ItemSerial _
                                          , ItemModel _
                                          , ItemCode _
                                          , ItemManufacturer _
                                          , SK_Specialist_ID _
                                          , UpdatedBy _
                                          , FDateUpdate _
                                          , FTimeUpdate _
                                          , UpdateServerDateTime _
                                          , RowUpdateVersion _
                                          }

            Dim FieldValue_() As Object = {ItemName_ _
                                           , ItemSerial_ _
                                           , ItemModel_ _
                                           , ItemCode_ _
                                           , ItemManufacturer_ _
                                           , SK_Specialist_ID_ _
                                           , UpdatedBy_ _
                                           , FDateUpdate_ _
                                           , FTimeUpdate_ _
                                           , UpdateServerDateTime_ _
                                           , RowUpdateVersion_ _
                                           }

            ' Same build-then-bind sequence as the other updates. Connection, transaction and
            ' @RowID are all attached to the returned command.
            Cmd_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, FieldName_, FieldValue_, "(RowID = @RowID)")
            Cmd_.Connection = Connection_
            Cmd_.Transaction = Transaction_
            Cmd_.Parameters.AddWithValue("@RowID", RowID_)

            If Cmd_.ExecuteNonQuery() > 0 Then

                Result_ = True

            End If

        Catch ex As SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_InCertificatePage_"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_InCertificatePage_"
        Finally
            Cmd_.Dispose()
        End Try

        Return Result_

    End Function

    ''' <summary>
    ''' Sets the single column named by FieldName_ to FieldValue_ for the row with RowID_, and
    ''' stamps the audit columns as the other updates do. FieldName_ must be a column of
    ''' SK_ReceiptD, such as one of the Table Fields constants. Unlike the other updates, it returns
    ''' True whenever no exception occurs, even if no row has RowID_. No -1 conversion is done, so
    ''' pass DBNull.Value to clear a column.
    ''' </summary>
    Public Function Update_OneField(RowID_ As Long, FieldName_ As String, FieldValue_ As Object) As Boolean

        Dim Result_ As Boolean = False
        Dim Cmd_ As New SqlClient.SqlCommand

        Try

            ' Audit values are built exactly as in the other updates. Changing one column here
            ' still bumps RowUpdateVersion and the update stamps.
            Dim UpdatedBy_ As Integer = ERP_Common.PublicVariables.CurrentUserInfo_.RowID
            Dim FDateUpdate_ As String = WelmeviaLibrary.FarsiDate.strFarsiDate
            Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()
            Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
            Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

            ' The caller's column comes first, then the five audit columns. Passing UpdatedBy or
            ' FDateUpdate as FieldName_ would name that column twice in the SET list, which SQL
            ' Server rejects. The error then lands in Err_ and the method returns False.
            Dim FieldName_Arr_() As Object = {FieldName_ _
                                          , UpdatedBy _
                                          , FDateUpdate _
                                          , FTimeUpdate _
                                          , UpdateServerDateTime _
                                          , RowUpdateVersion _
                                          }

            ' FieldValue_ goes through unchanged in the first position, matching the caller's
            ' column.
            Dim FieldValue_Arr_() As Object = {FieldValue_ _
                                           , UpdatedBy_ _
                                           , FDateUpdate_ _
                                           , FTimeUpdate_ _
                                           , UpdateServerDateTime_ _
                                           , RowUpdateVersion_ _
                                           }

            Cmd_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, FieldName_Arr_, FieldValue_Arr_, "(RowID = @RowID)")
            Cmd_.Connection = Connection_
            Cmd_.Transaction = Transaction_
            Cmd_.Parameters.AddWithValue("@RowID", RowID_)
            ' The affected-row count is ignored, which is why a missing RowID_ still yields True
            ' below.
            Cmd_.ExecuteNonQuery()

            Result_ = True

        Catch ex As SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_OneField"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_OneField"
        Finally
            Cmd_.Dispose()
        End Try

        Return Result_

    End Function

    ''' <summary>
    ''' Removes the row whose RowID equals RowID_ on the caller's connection and transaction,
    ''' returning True only when a row was deleted. It does not call Update_SummurizeInHeader. A
    ''' caller keeping SK_ReceiptH.CountDetail current must call that afterwards in the same
    ''' transaction.
    ''' </summary>
    Public Function Delete_(RowID_ As Long) As Boolean

        Dim Result_ As Boolean = False
        Dim Cmd_ As New SqlClient.SqlCommand

        Try

            ' One condition column and one value, paired by position. The builder takes the
            ' condition as name/value arrays rather than as a WHERE string.
            Dim FieldName_Arr_() As Object = {RowID}
            Dim ValueCondition_Arr_() As Object = {RowID_}

            Cmd_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Delete_Command(TableName_, FieldName_Arr_, ValueCondition_Arr_)
            Cmd_.Connection = Connection_
            Cmd_.Transaction = Transaction_

            ' Zero affected rows, for example when the row was already deleted, returns False with
            ' nothing recorded in Err_.
            If Cmd_.ExecuteNonQuery() > 0 Then

                Result_ = True

            End If

        Catch ex As SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Delete_"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Delete_"
        Finally
            Cmd_.Dispose()
        End Try

        Return Result_

    End Function

    Public Function Select_By_RowID(RowID_ As Long) As DataTable

        ' Each read owns its DataSet, adapter, connection and command. In Finally the command and
        ' adapter are disposed and the connection is closed.
        Dim Ds_ As New DataSet
        Dim Da_ As New SqlClient.SqlDataAdapter
        ' A fresh connection from PublicVariables.CnString, so this read is not part of the
        ' caller's Transaction_ and does not use Connection_.
        Dim Cn_ As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Cmd_ As New SqlClient.SqlCommand

        Try

            Cn_.Open()
            ' Build_SelectAll_Command receives the condition text containing @RowID. The value is
            ' bound below on this method's own connection.
            Cmd_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
            Cmd_.Connection = Cn_
            Cmd_.Parameters.AddWithValue("@RowID", RowID_)
            Da_.SelectCommand = Cmd_
            ' Fill puts the single result set into one table of Ds_, the table that Tables(0)
            ' returns. If no row matches, that table is empty, which CanEdit and CanDelete rely
            ' on.
            Da_.Fill(Ds_)

        Catch ex As SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
            ' Unlike the write methods, reads rethrow after recording in Err_. Throw without an
            ' argument keeps the original stack trace.
            Throw
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
            Throw
        Finally
            Cmd_.Dispose()
            Da_.Dispose()

            ' Closing only when the state is Open covers the case where Open itself threw.
            If Cn_.State = ConnectionState.Open Then
                Cn_.Close()
            End If
        End Try

        ' Reached only when Fill succeeded, since both catches rethrow. Tables(0) therefore exists
        ' here.
        Return Ds_.Tables(0)

    End Function

    ''' <summary>
    ''' Lists the details of one header for the current company, each row joined with display
    ''' columns. These are the user, urgency, laboratory, specialist and contractor names, the
    ''' contractor's code, the certificate header's IsFinish, and the names of the inserting and
    ''' updating users. The whole select is wrapped as subquery Q so that Where_ can filter on the
    ''' aliased columns, and the result is ordered by ItemNo.
    ''' </summary>
    Public Function Select_All(IsActive_ As ERP_Common.Enums.IsActive _
        , SK_ReceiptH_ID_ As Long _
        , Where_ As String _
        ) As DataTable

        Dim Ds_ As New DataSet
        Dim Da_ As New SqlClient.SqlDataAdapter
        Dim Cn_ As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Cmd_ As New SqlClient.SqlCommand

        Try
            Dim FilterByIsActive_ As String = ""

            ' Any enum value other than these three also adds nothing, because FilterByIsActive_
            ' keeps its empty starting value when no Case matches.
            Select Case IsActive_
                Case ERP_Common.Enums.IsActive.All 'All
                    FilterByIsActive_ = ""
                Case ERP_Common.Enums.IsActive.Active 'Active
                    FilterByIsActive_ = "and (A.IsActive=1)"
                Case ERP_Common.Enums.IsActive.NotActive 'NotActive
                    FilterByIsActive_ = "and (A.IsActive=0)"
            End Select

            Dim SqlStr_Select_ As String = ""
            ' A.* brings every detail column, so columns added to the table appear in the result
            ' without changing this text.
            SqlStr_Select_ &= "SELECT A.*" + vbCrLf
            SqlStr_Select_ &= ",U3.RowName AS SC_UserInfo_ID_Transferee_N" + vbCrLf
            SqlStr_Select_ &= ",FUT.Caption AS SK_Fix_UrgencyType_ID_N" + vbCrLf
            SqlStr_Select_ &= ",L.RowName AS SK_Laboratory_ID_N" + vbCrLf
            SqlStr_Select_ &= ",S.RowName AS SK_Specialist_ID_N" + vbCrLf
            SqlStr_Select_ &= ",PFPTC.RowCode AS GN_Person_GN_Fix_PersonType_ID_Contractor_C" + vbCrLf
            SqlStr_Select_ &= ",P.RowName AS GN_Person_GN_Fix_PersonType_ID_Contractor_N" + vbCrLf
            ' Comes from SK_CertificateH through SK_ReceiptD_ID. It is NULL when the item has no
            ' certificate header, and a detail with several certificate headers appears once per
            ' header.
            SqlStr_Select_ &= ",CH.IsFinish AS SK_CertificateH_IsFinish" + vbCrLf
            SqlStr_Select_ &= ",U1.RowName AS InsertedBy_N" + vbCrLf
            SqlStr_Select_ &= ",U2.RowName AS UpdatedBy_N" + vbCrLf
            SqlStr_Select_ &= "FROM SK_ReceiptD A " & vbCrLf
            ' Every join is LEFT, so a detail with a NULL or dangling reference still appears,
            ' with NULL in the joined column. For example, a row inserted with SK_Laboratory_ID_ =
            ' -1 has a NULL SK_Laboratory_ID and therefore a NULL SK_Laboratory_ID_N.
            SqlStr_Select_ &= "LEFT JOIN SC_UserInfo U3 ON A.SC_UserInfo_ID_Transferee = U3.RowID" + vbCrLf
            SqlStr_Select_ &= "LEFT JOIN SK_Fix_UrgencyType FUT ON A.SK_Fix_UrgencyType_ID = FUT.RowID" + vbCrLf
            SqlStr_Select_ &= "LEFT JOIN SK_Laboratory L ON A.SK_Laboratory_ID = L.RowID" + vbCrLf
            SqlStr_Select_ &= "LEFT JOIN SK_Specialist S ON A.SK_Specialist_ID = S.RowID" + vbCrLf
            SqlStr_Select_ &= "LEFT JOIN GN_Person_GN_Fix_PersonType PFPTC ON A.GN_Person_GN_Fix_PersonType_ID_Contractor = PFPTC.RowID" + vbCrLf
            SqlStr_Select_ &= "LEFT JOIN GN_Person P ON PFPTC.GN_Person_ID = P.RowID" + vbCrLf
            SqlStr_Select_ &= "LEFT JOIN SK_CertificateH CH ON A.RowID = CH.SK_ReceiptD_ID" + vbCrLf
            SqlStr_Select_ &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" + vbCrLf
            SqlStr_Select_ &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" + vbCrLf
            ' WHERE (1=1) lets every following condition start with AND, including the optional
            ' IsActive text appended last.
            SqlStr_Select_ &= "WHERE (1=1)" + vbCrLf
            SqlStr_Select_ &= "AND (A.GN_Company_ID = @GN_Company_ID)" + vbCrLf
            SqlStr_Select_ &= "AND (A.SK_ReceiptH_ID = @SK_ReceiptH_ID)" + vbCrLf
            ' Appends the IsActive condition, or an empty line when All was chosen.
            SqlStr_Select_ &= "" + FilterByIsActive_ + vbCrLf

            Dim Sql_Str_Final As String = ""
            ' READ UNCOMMITTED lets this read see rows that other transactions have not yet
            ' committed, without waiting on their locks. The setting applies to the rest of the
            ' batch on this connection.
            Sql_Str_Final &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " + vbCrLf
            Sql_Str_Final &= "SELECT * FROM " & vbCrLf
            ' Wrapping the select as Q makes aliases such as SK_Laboratory_ID_N usable in Where_.
            ' Where_ is appended verbatim after WHERE (1=1), so it must be empty or start with
            ' AND, for example "AND (Calibration = 1)".
            Sql_Str_Final &= "(" & SqlStr_Select_ & ")Q" & vbCrLf
            Sql_Str_Final &= "WHERE (1=1) " + vbCrLf
            Sql_Str_Final &= "" & Where_ + vbCrLf
            ' If ItemNo is a text column, the values made by Get_New_ItemNo (DocNo prefix plus
            ' two-digit suffix) sort in suffix order up to 99. A three-digit suffix such as 100
            ' sorts before 99 as text.
            Sql_Str_Final &= "ORDER BY ItemNo ASC" + vbCrLf
            Sql_Str_Final &= "" + vbCrLf

            Cn_.Open()
            Cmd_.Connection = Cn_
            Cmd_.CommandType = CommandType.Text
            Cmd_.CommandText = Sql_Str_Final
            With Cmd_
                ' The company comes from the session, not from an argument, so another company's
                ' details never appear even if they share the header ID.
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@SK_ReceiptH_ID", SK_ReceiptH_ID_)
            End With
            Da_.SelectCommand = Cmd_
            Da_.Fill(Ds_)

        Catch ex As SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_All"
            Throw
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_All"
            Throw
        Finally
            Cmd_.Dispose()
            Da_.Dispose()

            If Cn_.State = ConnectionState.Open Then
                Cn_.Close()
            End If
        End Try

        Return Ds_.Tables(0)

    End Function

    ''' <summary>
    ''' Searches details across all headers of the current company. Each row also carries the
    ''' header's receipt date, DocNo, and the code and name of the person referenced by the header.
    ''' Each ID filter is skipped when its argument is -1. Each DontShow_ flag, when True, excludes
    ''' one group: outsourced, assigned to a specialist, present in SK_CertificateH, or present in
    ''' SK_SaleInvoiceD. SearchDocs_ picks an optional receipt FDate or DocNo range. No ORDER BY is
    ''' applied.
    ''' </summary>
    Public Function Select_All_2__(IsActive_ As ERP_Common.Enums.IsActive _
        , SC_UserInfo_ID_Transferee_ As Integer _
        , SK_Fix_UrgencyType_ID_ As Long _
        , SK_Specialist_ID_ As Long _
        , GN_Person_GN_Fix_PersonType_ID_ As Long _
        , FDate_1_ As String _
        , FDate_2_ As String _
        , DocNo_1_ As Long _
        , DocNo_2_ As Long _
        , SearchDocs_ As ERP_Common.Enums.SearchDocs _
        , DontShow_IsOutsourc_ As Boolean _
        , DontShow_IsAssignedToSpecialist_ As Boolean _
        , DontShow_IsExistInCertificateH_ As Boolean _
        , DontShow_IsExistInSaleInvoiceD_ As Boolean _
        , Where_ As String _
        ) As DataTable

        Dim Ds_ As New DataSet
        Dim Da_ As New SqlClient.SqlDataAdapter
        Dim Cn_ As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Cmd_ As New SqlClient.SqlCommand

        Try
            Dim FilterByIsActive_ As String = ""

            Select Case IsActive_
                Case ERP_Common.Enums.IsActive.All 'All
                    FilterByIsActive_ = ""
                Case ERP_Common.Enums.IsActive.Active 'Active
                    FilterByIsActive_ = "and (A.IsActive=1)"
                Case ERP_Common.Enums.IsActive.NotActive 'NotActive
                    FilterByIsActive_ = "and (A.IsActive=0)"
            End Select

            Dim SqlStr_Select_ As String = ""
            ' These header columns come from the LEFT JOIN on SK_ReceiptH below. They are NULL for
            ' a detail whose header row is missing, and such a detail then fails any range filter
            ' on them.
            SqlStr_Select_ &= "SELECT A.*" + vbCrLf
            SqlStr_Select_ &= ",RH.ReceiptFDate" + vbCrLf
            SqlStr_Select_ &= ",RH.ReceiptDate" + vbCrLf
            SqlStr_Select_ &= ",RH.DocNo" + vbCrLf
            SqlStr_Select_ &= ",U3.RowName AS SC_UserInfo_ID_Transferee_N" + vbCrLf
            SqlStr_Select_ &= ",FUT.Caption AS SK_Fix_UrgencyType_ID_N" + vbCrLf
            SqlStr_Select_ &= ",L.RowName AS SK_Laboratory_ID_N" + vbCrLf
            SqlStr_Select_ &= ",S.RowName AS SK_Specialist_ID_N" + vbCrLf
            SqlStr_Select_ &= ",PFPTC.RowCode AS GN_Person_GN_Fix_PersonType_ID_Contractor_C" + vbCrLf
            SqlStr_Select_ &= ",P.RowName AS GN_Person_GN_Fix_PersonType_ID_Contractor_N" + vbCrLf
            SqlStr_Select_ &= ",PFPT.RowCode AS GN_Person_GN_Fix_PersonType_ID_C" + vbCrLf
            SqlStr_Select_ &= ",P_2.RowName AS GN_Person_GN_Fix_PersonType_ID_N" + vbCrLf
            SqlStr_Select_ &= ",U1.RowName AS InsertedBy_N" + vbCrLf
            SqlStr_Select_ &= ",U2.RowName AS UpdatedBy_N" + vbCrLf
            ' Only the main select changes between the search methods. The FROM and join list that
            ' follows is the same in all four and in Select_Report.
            SqlStr_Select_ &= "FROM SK_ReceiptD A " & vbCrLf
            SqlStr_Select_ &= "LEFT JOIN SC_UserInfo U3 ON A.SC_UserInfo_ID_Transferee = U3.RowID" + vbCrLf
            SqlStr_Select_ &= "LEFT JOIN SK_Fix_UrgencyType FUT ON A.SK_Fix_UrgencyType_ID = FUT.RowID" + vbCrLf
            SqlStr_Select_ &= "LEFT JOIN SK_Laboratory L ON A.SK_Laboratory_ID = L.RowID" + vbCrLf
            SqlStr_Select_ &= "LEFT JOIN SK_Specialist S ON A.SK_Specialist_ID = S.RowID" + vbCrLf
            SqlStr_Select_ &= "LEFT JOIN GN_Person_GN_Fix_PersonType PFPTC ON A.GN_Person_GN_Fix_PersonType_ID_Contractor = PFPTC.RowID" + vbCrLf
            SqlStr_Select_ &= "LEFT JOIN GN_Person P ON PFPTC.GN_Person_ID = P.RowID" + vbCrLf
            ' Two joins reach the person behind the header: first the header's
            ' GN_Person_GN_Fix_PersonType row, then its GN_Person, giving the _C and _N columns.
            ' These joins are separate from the contractor's PFPTC and P joins above.
            SqlStr_Select_ &= "LEFT JOIN SK_ReceiptH RH ON A.SK_ReceiptH_ID = RH.RowID" + vbCrLf
            SqlStr_Select_ &= "LEFT JOIN GN_Person_GN_Fix_PersonType PFPT ON RH.GN_Person_GN_Fix_PersonType_ID = PFPT.RowID" + vbCrLf
            SqlStr_Select_ &= "LEFT JOIN GN_Person P_2 ON PFPT.GN_Person_ID = P_2.RowID" + vbCrLf
            SqlStr_Select_ &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" + vbCrLf
            SqlStr_Select_ &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" + vbCrLf
            SqlStr_Select_ &= "WHERE (1=1)" + vbCrLf
            ' Company restriction on the detail row itself, placed first so every optional
            ' condition narrows it further.
            SqlStr_Select_ &= "AND (A.GN_Company_ID = @GN_Company_ID)" + vbCrLf
            ' When a DontShow_ flag is False, no condition is added and both states are listed.
            ' When it is True, a NULL in the tested column also fails the comparison, so such rows
            ' are dropped too.
            If DontShow_IsOutsourc_ Then
                SqlStr_Select_ &= "AND (A.IsOutsourc = 'False')" + vbCrLf
            End If
            If DontShow_IsAssignedToSpecialist_ Then
                SqlStr_Select_ &= "AND (A.IsAssignedToSpecialist = 'False')" + vbCrLf
            End If
            ' -1 means no filter for each of these four IDs, and any other value, including 0,
            ' requires an exact match. Example: SK_Specialist_ID_ = 12 keeps only specialist 12,
            ' while -1 keeps every row, including those with no specialist.
            If SC_UserInfo_ID_Transferee_ <> -1 Then
                SqlStr_Select_ &= "AND (A.SC_UserInfo_ID_Transferee = @SC_UserInfo_ID_Transferee)" + vbCrLf
            End If
            If SK_Fix_UrgencyType_ID_ <> -1 Then
                SqlStr_Select_ &= "AND (A.SK_Fix_UrgencyType_ID = @SK_Fix_UrgencyType_ID)" + vbCrLf
            End If
            If SK_Specialist_ID_ <> -1 Then
                SqlStr_Select_ &= "AND (A.SK_Specialist_ID = @SK_Specialist_ID)" + vbCrLf
            End If
            ' This filter is on the header's person reference, not on the detail's contractor or
            ' certificate person.
            If GN_Person_GN_Fix_PersonType_ID_ <> -1 Then
                SqlStr_Select_ &= "AND (RH.GN_Person_GN_Fix_PersonType_ID = @GN_Person_GN_Fix_PersonType_ID)" + vbCrLf
            End If
            ' ReceiptFDate compares the header column against the strings FDate_1_ and FDate_2_.
            ' ReceiptNo compares DocNo with inclusive bounds, so DocNo_1_ = 10 and DocNo_2_ = 12
            ' keep headers 10, 11 and 12. All adds no range.
            Select Case SearchDocs_
                Case ERP_Common.Enums.SearchDocs.ReceiptFDate
                    SqlStr_Select_ &= "AND (RH.ReceiptFDate BETWEEN @FDate_1 AND @FDate_2 )" + vbCrLf
                Case ERP_Common.Enums.SearchDocs.ReceiptNo
                    SqlStr_Select_ &= "AND (RH.DocNo BETWEEN @DocNo_1 AND @DocNo_2 )" + vbCrLf
                Case ERP_Common.Enums.SearchDocs.All
            End Select

            ' Excludes a detail referenced by any SK_CertificateH row, whether or not that
            ' certificate is finished.
            If DontShow_IsExistInCertificateH_ Then
                SqlStr_Select_ &= "AND (A.RowID NOT IN(SELECT CH.SK_ReceiptD_ID FROM SK_CertificateH CH))" + vbCrLf
            End If

            ' This exclusion looks in SK_SaleInvoiceD.SK_ReceiptD_ID. Select_For_SaleInvoiceD
            ' checks the SK_SaleInvoiceD_ReceiptD table instead.
            If DontShow_IsExistInSaleInvoiceD_ Then
                SqlStr_Select_ &= "AND (A.RowID NOT IN(SELECT SID.SK_ReceiptD_ID FROM SK_SaleInvoiceD SID))" + vbCrLf
            End If

            ' The IsActive condition goes last. Its lowercase "and" is accepted by SQL like the
            ' uppercase ones.
            SqlStr_Select_ &= "" + FilterByIsActive_ + vbCrLf

            Dim Sql_Str_Final As String = ""
            ' The same READ UNCOMMITTED prefix as Select_All, so the search does not wait on open
            ' write transactions.
            Sql_Str_Final &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " + vbCrLf
            Sql_Str_Final &= "SELECT * FROM " & vbCrLf
            Sql_Str_Final &= "(" & SqlStr_Select_ & ")Q" & vbCrLf
            Sql_Str_Final &= "WHERE (1=1) " + vbCrLf
            ' Where_ is evaluated against Q, so it can test header and display columns such as
            ' DocNo or SK_Specialist_ID_N as well as detail columns.
            Sql_Str_Final &= "" & Where_ + vbCrLf
            Sql_Str_Final &= "" + vbCrLf

            Cn_.Open()
            Cmd_.Connection = Cn_
            Cmd_.CommandType = CommandType.Text
            Cmd_.CommandText = Sql_Str_Final
            With Cmd_
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                ' Every parameter is supplied whatever filters were chosen. A parameter that the
                ' text does not mention is simply unused by the batch.
                .Parameters.AddWithValue("@SC_UserInfo_ID_Transferee", SC_UserInfo_ID_Transferee_)
                .Parameters.AddWithValue("@SK_Fix_UrgencyType_ID", SK_Fix_UrgencyType_ID_)
                .Parameters.AddWithValue("@SK_Specialist_ID", SK_Specialist_ID_)
                .Parameters.AddWithValue("@GN_Person_GN_Fix_PersonType_ID", GN_Person_GN_Fix_PersonType_ID_)
                .Parameters.AddWithValue("@FDate_1", FDate_1_)
                .Parameters.AddWithValue("@FDate_2", FDate_2_)
                .Parameters.AddWithValue("@DocNo_1", DocNo_1_)
                .Parameters.AddWithValue("@DocNo_2", DocNo_2_)
            End With
            Da_.SelectCommand = Cmd_
            Da_.Fill(Ds_)

        Catch ex As SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_All_2"
            Throw
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_All_2"
            Throw
        Finally
            Cmd_.Dispose()
            Da_.Dispose()

            If Cn_.State = ConnectionState.Open Then
                Cn_.Close()
            End If
        End Try

        Return Ds_.Tables(0)

    End Function

    ''' <summary>
    ''' Lists the current company's details that meet all of these conditions: not transferred, not
    ''' delivered, not outsourced, not assigned to a specialist, and without any SK_CertificateH
    ''' row. The same optional ID, receipt date and DocNo filters as Select_All_2__ apply. Rows with
    ''' the latest receipt FDate come first.
    ''' </summary>
    Public Function Select_For_SendToLabratory(IsActive_ As ERP_Common.Enums.IsActive _
        , SC_UserInfo_ID_Transferee_ As Integer _
        , SK_Fix_UrgencyType_ID_ As Long _
        , SK_Specialist_ID_ As Long _
        , GN_Person_GN_Fix_PersonType_ID_ As Long _
        , FDate_1_ As String _
        , FDate_2_ As String _
        , DocNo_1_ As Long _
        , DocNo_2_ As Long _
        , SearchDocs_ As ERP_Common.Enums.SearchDocs _
        , Where_ As String _
        ) As DataTable

        Dim Ds_ As New DataSet
        Dim Da_ As New SqlClient.SqlDataAdapter
        Dim Cn_ As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Cmd_ As New SqlClient.SqlCommand

        Try
            Dim FilterByIsActive_ As String = ""

            Select Case IsActive_
                Case ERP_Common.Enums.IsActive.All 'All
                    FilterByIsActive_ = ""
                Case ERP_Common.Enums.IsActive.Active 'Active
                    FilterByIsActive_ = "and (A.IsActive=1)"
                Case ERP_Common.Enums.IsActive.NotActive 'NotActive
                    FilterByIsActive_ = "and (A.IsActive=0)"
            End Select

            Dim SqlStr_Select_ As String = ""
            SqlStr_Select_ &= "SELECT A.*" + vbCrLf
            SqlStr_Select_ &= ",RH.ReceiptFDate" + vbCrLf
            SqlStr_Select_ &= ",RH.ReceiptDate" + vbCrLf
            SqlStr_Select_ &= ",RH.DocNo" + vbCrLf
            SqlStr_Select_ &= ",U3.RowName AS SC_UserInfo_ID_Transferee_N" + vbCrLf
            SqlStr_Select_ &= ",FUT.Caption AS SK_Fix_UrgencyType_ID_N" + vbCrLf
            SqlStr_Select_ &= ",L.RowName AS SK_Laboratory_ID_N" + vbCrLf
            SqlStr_Select_ &= ",S.RowName AS SK_Specialist_ID_N" + vbCrLf
            SqlStr_Select_ &= ",PFPTC.RowCode AS GN_Person_GN_Fix_PersonType_ID_Contractor_C" + vbCrLf
            SqlStr_Select_ &= ",P.RowName AS GN_Person_GN_Fix_PersonType_ID_Contractor_N" + vbCrLf
            SqlStr_Select_ &= ",PFPT.RowCode AS GN_Person_GN_Fix_PersonType_ID_C" + vbCrLf
            SqlStr_Select_ &= ",P_2.RowName AS GN_Person_GN_Fix_PersonType_ID_N" + vbCrLf
            SqlStr_Select_ &= ",U1.RowName AS InsertedBy_N" + vbCrLf
            SqlStr_Select_ &= ",U2.RowName AS UpdatedBy_N" + vbCrLf
            SqlStr_Select_ &= "FROM SK_ReceiptD A " & vbCrLf
            SqlStr_Select_ &= "LEFT JOIN SC_UserInfo U3 ON A.SC_UserInfo_ID_Transferee = U3.RowID" + vbCrLf
            SqlStr_Select_ &= "LEFT JOIN SK_Fix_UrgencyType FUT ON A.SK_Fix_UrgencyType_ID = FUT.RowID" + vbCrLf
            SqlStr_Select_ &= "LEFT JOIN SK_Laboratory L ON A.SK_Laboratory_ID = L.RowID" + vbCrLf
            SqlStr_Select_ &= "LEFT JOIN SK_Specialist S ON A.SK_Specialist_ID = S.RowID" + vbCrLf
            SqlStr_Select_ &= "LEFT JOIN GN_Person_GN_Fix_PersonType PFPTC ON A.GN_Person_GN_Fix_PersonType_ID_Contractor = PFPTC.RowID" + vbCrLf
            SqlStr_Select_ &= "LEFT JOIN GN_Person P ON PFPTC.GN_Person_ID = P.RowID" + vbCrLf
            SqlStr_Select_ &= "LEFT JOIN SK_ReceiptH RH ON A.SK_ReceiptH_ID = RH.RowID" + vbCrLf
            SqlStr_Select_ &= "LEFT JOIN GN_Person_GN_Fix_PersonType PFPT ON RH.GN_Person_GN_Fix_PersonType_ID = PFPT.RowID" + vbCrLf
            SqlStr_Select_ &= "LEFT JOIN GN_Person P_2 ON PFPT.GN_Person_ID = P_2.RowID" + vbCrLf
            SqlStr_Select_ &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" + vbCrLf
            SqlStr_Select_ &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" + vbCrLf
            SqlStr_Select_ &= "WHERE (1=1)" + vbCrLf
            SqlStr_Select_ &= "AND (A.GN_Company_ID = @GN_Company_ID)" + vbCrLf
            ' IsTransfered must be False for a detail to be offered. Insert_ always sets it False,
            ' and among the update methods only Update_OneField could change it.
            SqlStr_Select_ &= "AND (A.IsTransfered = 'False')" + vbCrLf
            ' ISNULL maps a NULL IsDelivered to 'False', so rows where delivery was never set are
            ' kept. The other flags are compared directly, so a NULL in IsTransfered, IsOutsourc
            ' or IsAssignedToSpecialist drops the row.
            SqlStr_Select_ &= "AND (ISNULL(A.IsDelivered,'False') = 'False')" + vbCrLf
            SqlStr_Select_ &= "AND (A.IsOutsourc = 'False')" + vbCrLf
            SqlStr_Select_ &= "AND (A.IsAssignedToSpecialist = 'False')" + vbCrLf
            ' Any certificate header for the detail removes it from this list, so issuing a
            ' certificate takes the item out of the send-to-laboratory queue.
            SqlStr_Select_ &= "AND (A.RowID NOT IN(SELECT CH.SK_ReceiptD_ID FROM SK_CertificateH CH))" + vbCrLf
            If SC_UserInfo_ID_Transferee_ <> -1 Then
                SqlStr_Select_ &= "AND (A.SC_UserInfo_ID_Transferee = @SC_UserInfo_ID_Transferee)" + vbCrLf
            End If
            If SK_Fix_UrgencyType_ID_ <> -1 Then
                SqlStr_Select_ &= "AND (A.SK_Fix_UrgencyType_ID = @SK_Fix_UrgencyType_ID)" + vbCrLf
            End If
            If SK_Specialist_ID_ <> -1 Then
                SqlStr_Select_ &= "AND (A.SK_Specialist_ID = @SK_Specialist_ID)" + vbCrLf
            End If
            If GN_Person_GN_Fix_PersonType_ID_ <> -1 Then
                SqlStr_Select_ &= "AND (RH.GN_Person_GN_Fix_PersonType_ID = @GN_Person_GN_Fix_PersonType_ID)" + vbCrLf
            End If
            Select Case SearchDocs_
                Case ERP_Common.Enums.SearchDocs.ReceiptFDate
                    SqlStr_Select_ &= "AND (RH.ReceiptFDate BETWEEN @FDate_1 AND @FDate_2 )" + vbCrLf
                Case ERP_Common.Enums.SearchDocs.ReceiptNo
                    SqlStr_Select_ &= "AND (RH.DocNo BETWEEN @DocNo_1 AND @DocNo_2 )" + vbCrLf
                Case ERP_Common.Enums.SearchDocs.All
            End Select

            SqlStr_Select_ &= "" + FilterByIsActive_ + vbCrLf

            Dim Sql_Str_Final As String = ""
            Sql_Str_Final &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " + vbCrLf
            Sql_Str_Final &= "SELECT * FROM " & vbCrLf
            Sql_Str_Final &= "(" & SqlStr_Select_ & ")Q" & vbCrLf
            Sql_Str_Final &= "WHERE (1=1) " + vbCrLf
            Sql_Str_Final &= "" & Where_ + vbCrLf
            ' Descending order on the header's ReceiptFDate column, which is visible in Q because
            ' RH.ReceiptFDate is selected; the order follows that column's stored values.
            Sql_Str_Final &= "ORDER BY ReceiptFDate DESC" + vbCrLf
            Sql_Str_Final &= "" + vbCrLf

            Cn_.Open()
            Cmd_.Connection = Cn_
            Cmd_.CommandType = CommandType.Text
            Cmd_.CommandText = Sql_Str_Final
            With Cmd_
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@SC_UserInfo_ID_Transferee", SC_UserInfo_ID_Transferee_)
                .Parameters.AddWithValue("@SK_Fix_UrgencyType_ID", SK_Fix_UrgencyType_ID_)
                .Parameters.AddWithValue("@SK_Specialist_ID", SK_Specialist_ID_)
                .Parameters.AddWithValue("@GN_Person_GN_Fix_PersonType_ID", GN_Person_GN_Fix_PersonType_ID_)
                .Parameters.AddWithValue("@FDate_1", FDate_1_)
                .Parameters.AddWithValue("@FDate_2", FDate_2_)
                .Parameters.AddWithValue("@DocNo_1", DocNo_1_)
                .Parameters.AddWithValue("@DocNo_2", DocNo_2_)
            End With
            Da_.SelectCommand = Cmd_
            Da_.Fill(Ds_)

        Catch ex As SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_For_SendToLabratory"
            Throw
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_For_SendToLabratory"
            Throw
        Finally
            Cmd_.Dispose()
            Da_.Dispose()

            If Cn_.State = ConnectionState.Open Then
                Cn_.Close()
            End If
        End Try

        Return Ds_.Tables(0)

    End Function

    ''' <summary>
    ''' Lists the current company's untransferred details that are outsourced or assigned to a
    ''' specialist and have no SK_CertificateH row yet, with the same joined columns and optional
    ''' filters as Select_All_2__. Select_For_SendToLabratory requires both flags False, so no
    ''' detail can meet the fixed conditions of both methods at once.
    ''' </summary>
    Public Function Select_For_CertificateH(IsActive_ As ERP_Common.Enums.IsActive _
        , SC_UserInfo_ID_Transferee_ As Integer _
        , SK_Fix_UrgencyType_ID_ As Long _
        , SK_Specialist_ID_ As Long _
        , GN_Person_GN_Fix_PersonType_ID_ As Long _
        , FDate_1_ As String _
        , FDate_2_ As String _
        , DocNo_1_ As Long _
        , DocNo_2_ As Long _
        , SearchDocs_ As ERP_Common.Enums.SearchDocs _
        , Where_ As String _
        ) As DataTable

        Dim Ds_ As New DataSet
        Dim Da_ As New SqlClient.SqlDataAdapter
        Dim Cn_ As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Cmd_ As New SqlClient.SqlCommand

        Try
            Dim FilterByIsActive_ As String = ""

            Select Case IsActive_
                Case ERP_Common.Enums.IsActive.All 'All
                    FilterByIsActive_ = ""
                Case ERP_Common.Enums.IsActive.Active 'Active
                    FilterByIsActive_ = "and (A.IsActive=1)"
                Case ERP_Common.Enums.IsActive.NotActive 'NotActive
                    FilterByIsActive_ = "and (A.IsActive=0)"
            End Select

            Dim SqlStr_Select_ As String = ""
            SqlStr_Select_ &= "SELECT A.*" + vbCrLf
            SqlStr_Select_ &= ",RH.ReceiptFDate" + vbCrLf
            SqlStr_Select_ &= ",RH.ReceiptDate" + vbCrLf
            SqlStr_Select_ &= ",RH.DocNo" + vbCrLf
            SqlStr_Select_ &= ",U3.RowName AS SC_UserInfo_ID_Transferee_N" + vbCrLf
            SqlStr_Select_ &= ",FUT.Caption AS SK_Fix_UrgencyType_ID_N" + vbCrLf
            SqlStr_Select_ &= ",L.RowName AS SK_Laboratory_ID_N" + vbCrLf
            SqlStr_Select_ &= ",S.RowName AS SK_Specialist_ID_N" + vbCrLf
            SqlStr_Select_ &= ",PFPTC.RowCode AS GN_Person_GN_Fix_PersonType_ID_Contractor_C" + vbCrLf
            SqlStr_Select_ &= ",P.RowName AS GN_Person_GN_Fix_PersonType_ID_Contractor_N" + vbCrLf
            SqlStr_Select_ &= ",PFPT.RowCode AS GN_Person_GN_Fix_PersonType_ID_C" + vbCrLf
            SqlStr_Select_ &= ",P_2.RowName AS GN_Person_GN_Fix_PersonType_ID_N" + vbCrLf
            SqlStr_Select_ &= ",U1.RowName AS InsertedBy_N" + vbCrLf
            SqlStr_Select_ &= ",U2.RowName AS UpdatedBy_N" + vbCrLf
            SqlStr_Select_ &= "FROM SK_ReceiptD A " & vbCrLf
            SqlStr_Select_ &= "LEFT JOIN SC_UserInfo U3 ON A.SC_UserInfo_ID_Transferee = U3.RowID" + vbCrLf
            SqlStr_Select_ &= "LEFT JOIN SK_Fix_UrgencyType FUT ON A.SK_Fix_UrgencyType_ID = FUT.RowID" + vbCrLf
            SqlStr_Select_ &= "LEFT JOIN SK_Laboratory L ON A.SK_Laboratory_ID = L.RowID" + vbCrLf
            SqlStr_Select_ &= "LEFT JOIN SK_Specialist S ON A.SK_Specialist_ID = S.RowID" + vbCrLf
            SqlStr_Select_ &= "LEFT JOIN GN_Person_GN_Fix_PersonType PFPTC ON A.GN_Person_GN_Fix_PersonType_ID_Contractor = PFPTC.RowID" + vbCrLf
            SqlStr_Select_ &= "LEFT JOIN GN_Person P ON PFPTC.GN_Person_ID = P.RowID" + vbCrLf
            SqlStr_Select_ &= "LEFT JOIN SK_ReceiptH RH ON A.SK_ReceiptH_ID = RH.RowID" + vbCrLf
            SqlStr_Select_ &= "LEFT JOIN GN_Person_GN_Fix_PersonType PFPT ON RH.GN_Person_GN_Fix_PersonType_ID = PFPT.RowID" + vbCrLf
            SqlStr_Select_ &= "LEFT JOIN GN_Person P_2 ON PFPT.GN_Person_ID = P_2.RowID" + vbCrLf
            SqlStr_Select_ &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" + vbCrLf
            SqlStr_Select_ &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" + vbCrLf
            SqlStr_Select_ &= "WHERE (1=1)" + vbCrLf
            SqlStr_Select_ &= "AND (A.GN_Company_ID = @GN_Company_ID)" + vbCrLf
            ' Same transfer condition as the send-to-laboratory list. Without the ISNULL used
            ' there for IsDelivered, delivery state is not tested at all here.
            SqlStr_Select_ &= "AND (A.IsTransfered = 'False')" + vbCrLf
            ' The parentheses keep the OR inside one AND term. Without them, AND binds tighter, so
            ' a row with IsAssignedToSpecialist = 'True' would escape the company and transfer
            ' conditions written before it.
            SqlStr_Select_ &= "AND (A.IsOutsourc = 'True' OR A.IsAssignedToSpecialist = 'True' )" + vbCrLf
            ' Once any certificate header exists for a detail, it leaves this list, whatever the
            ' certificate's IsFinish value.
            SqlStr_Select_ &= "AND (A.RowID NOT IN(SELECT CH.SK_ReceiptD_ID FROM SK_CertificateH CH))" + vbCrLf
            If SC_UserInfo_ID_Transferee_ <> -1 Then
                SqlStr_Select_ &= "AND (A.SC_UserInfo_ID_Transferee = @SC_UserInfo_ID_Transferee)" + vbCrLf
            End If
            If SK_Fix_UrgencyType_ID_ <> -1 Then
                SqlStr_Select_ &= "AND (A.SK_Fix_UrgencyType_ID = @SK_Fix_UrgencyType_ID)" + vbCrLf
            End If
            If SK_Specialist_ID_ <> -1 Then
                SqlStr_Select_ &= "AND (A.SK_Specialist_ID = @SK_Specialist_ID)" + vbCrLf
            End If
            If GN_Person_GN_Fix_PersonType_ID_ <> -1 Then
                SqlStr_Select_ &= "AND (RH.GN_Person_GN_Fix_PersonType_ID = @GN_Person_GN_Fix_PersonType_ID)" + vbCrLf
            End If
            Select Case SearchDocs_
                Case ERP_Common.Enums.SearchDocs.ReceiptFDate
                    SqlStr_Select_ &= "AND (RH.ReceiptFDate BETWEEN @FDate_1 AND @FDate_2 )" + vbCrLf
                Case ERP_Common.Enums.SearchDocs.ReceiptNo
                    SqlStr_Select_ &= "AND (RH.DocNo BETWEEN @DocNo_1 AND @DocNo_2 )" + vbCrLf
                Case ERP_Common.Enums.SearchDocs.All
            End Select

            SqlStr_Select_ &= "" + FilterByIsActive_ + vbCrLf

            Dim Sql_Str_Final As String = ""
            Sql_Str_Final &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " + vbCrLf
            Sql_Str_Final &= "SELECT * FROM " & vbCrLf
            Sql_Str_Final &= "(" & SqlStr_Select_ & ")Q" & vbCrLf
            Sql_Str_Final &= "WHERE (1=1) " + vbCrLf
            Sql_Str_Final &= "" & Where_ + vbCrLf
            Sql_Str_Final &= "" + vbCrLf

            Cn_.Open()
            Cmd_.Connection = Cn_
            Cmd_.CommandType = CommandType.Text
            Cmd_.CommandText = Sql_Str_Final
            With Cmd_
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@SC_UserInfo_ID_Transferee", SC_UserInfo_ID_Transferee_)
                .Parameters.AddWithValue("@SK_Fix_UrgencyType_ID", SK_Fix_UrgencyType_ID_)
                .Parameters.AddWithValue("@SK_Specialist_ID", SK_Specialist_ID_)
                .Parameters.AddWithValue("@GN_Person_GN_Fix_PersonType_ID", GN_Person_GN_Fix_PersonType_ID_)
                .Parameters.AddWithValue("@FDate_1", FDate_1_)
                .Parameters.AddWithValue("@FDate_2", FDate_2_)
                .Parameters.AddWithValue("@DocNo_1", DocNo_1_)
                .Parameters.AddWithValue("@DocNo_2", DocNo_2_)
            End With
            Da_.SelectCommand = Cmd_
            Da_.Fill(Ds_)

        Catch ex As SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_For_SendToLabratory"
            Throw
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_For_SendToLabratory"
            Throw
        Finally
            Cmd_.Dispose()
            Da_.Dispose()

            If Cn_.State = ConnectionState.Open Then
                Cn_.Close()
            End If
        End Try

        Return Ds_.Tables(0)

    End Function

    ''' <summary>
    ''' Lists the current company's untransferred, undelivered details that are not yet linked in
    ''' SK_SaleInvoiceD_ReceiptD, whatever their outsourcing, specialist or certificate state. The
    ''' optional filters match Select_All_2__, and no ORDER BY is applied.
    ''' </summary>
    Public Function Select_For_SaleInvoiceD(IsActive_ As ERP_Common.Enums.IsActive _
        , SC_UserInfo_ID_Transferee_ As Integer _
        , SK_Fix_UrgencyType_ID_ As Long _
        , SK_Specialist_ID_ As Long _
        , GN_Person_GN_Fix_PersonType_ID_ As Long _
        , FDate_1_ As String _
        , FDate_2_ As String _
        , DocNo_1_ As Long _
        , DocNo_2_ As Long _
        , SearchDocs_ As ERP_Common.Enums.SearchDocs _
        , Where_ As String _
        ) As DataTable

        Dim Ds_ As New DataSet
        Dim Da_ As New SqlClient.SqlDataAdapter
        Dim Cn_ As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Cmd_ As New SqlClient.SqlCommand

        Try
            Dim FilterByIsActive_ As String = ""

            Select Case IsActive_
                Case ERP_Common.Enums.IsActive.All 'All
                    FilterByIsActive_ = ""
                Case ERP_Common.Enums.IsActive.Active 'Active
                    FilterByIsActive_ = "and (A.IsActive=1)"
                Case ERP_Common.Enums.IsActive.NotActive 'NotActive
                    FilterByIsActive_ = "and (A.IsActive=0)"
            End Select

            Dim SqlStr_Select_ As String = ""
            SqlStr_Select_ &= "SELECT A.*" + vbCrLf
            SqlStr_Select_ &= ",RH.ReceiptFDate" + vbCrLf
            SqlStr_Select_ &= ",RH.ReceiptDate" + vbCrLf
            SqlStr_Select_ &= ",RH.DocNo" + vbCrLf
            SqlStr_Select_ &= ",U3.RowName AS SC_UserInfo_ID_Transferee_N" + vbCrLf
            SqlStr_Select_ &= ",FUT.Caption AS SK_Fix_UrgencyType_ID_N" + vbCrLf
            SqlStr_Select_ &= ",L.RowName AS SK_Laboratory_ID_N" + vbCrLf
            SqlStr_Select_ &= ",S.RowName AS SK_Specialist_ID_N" + vbCrLf
            SqlStr_Select_ &= ",PFPTC.RowCode AS GN_Person_GN_Fix_PersonType_ID_Contractor_C" + vbCrLf
            SqlStr_Select_ &= ",P.RowName AS GN_Person_GN_Fix_PersonType_ID_Contractor_N" + vbCrLf
            SqlStr_Select_ &= ",PFPT.RowCode AS GN_Person_GN_Fix_PersonType_ID_C" + vbCrLf
            SqlStr_Select_ &= ",P_2.RowName AS GN_Person_GN_Fix_PersonType_ID_N" + vbCrLf
            SqlStr_Select_ &= ",U1.RowName AS InsertedBy_N" + vbCrLf
            SqlStr_Select_ &= ",U2.RowName AS UpdatedBy_N" + vbCrLf
            SqlStr_Select_ &= "FROM SK_ReceiptD A " & vbCrLf
            SqlStr_Select_ &= "LEFT JOIN SC_UserInfo U3 ON A.SC_UserInfo_ID_Transferee = U3.RowID" + vbCrLf
            SqlStr_Select_ &= "LEFT JOIN SK_Fix_UrgencyType FUT ON A.SK_Fix_UrgencyType_ID = FUT.RowID" + vbCrLf
            SqlStr_Select_ &= "LEFT JOIN SK_Laboratory L ON A.SK_Laboratory_ID = L.RowID" + vbCrLf
            SqlStr_Select_ &= "LEFT JOIN SK_Specialist S ON A.SK_Specialist_ID = S.RowID" + vbCrLf
            SqlStr_Select_ &= "LEFT JOIN GN_Person_GN_Fix_PersonType PFPTC ON A.GN_Person_GN_Fix_PersonType_ID_Contractor = PFPTC.RowID" + vbCrLf
            SqlStr_Select_ &= "LEFT JOIN GN_Person P ON PFPTC.GN_Person_ID = P.RowID" + vbCrLf
            SqlStr_Select_ &= "LEFT JOIN SK_ReceiptH RH ON A.SK_ReceiptH_ID = RH.RowID" + vbCrLf
            SqlStr_Select_ &= "LEFT JOIN GN_Person_GN_Fix_PersonType PFPT ON RH.GN_Person_GN_Fix_PersonType_ID = PFPT.RowID" + vbCrLf
            SqlStr_Select_ &= "LEFT JOIN GN_Person P_2 ON PFPT.GN_Person_ID = P_2.RowID" + vbCrLf
            SqlStr_Select_ &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" + vbCrLf
            SqlStr_Select_ &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" + vbCrLf
            SqlStr_Select_ &= "WHERE (1=1)" + vbCrLf
            SqlStr_Select_ &= "AND (A.GN_Company_ID = @GN_Company_ID)" + vbCrLf
            SqlStr_Select_ &= "AND (A.IsTransfered = 'False')" + vbCrLf
            ' A NULL IsDelivered counts as not delivered, as in Select_For_SendToLabratory.
            SqlStr_Select_ &= "AND (ISNULL(A.IsDelivered,'False') = 'False')" + vbCrLf
            ' A detail referenced by any row of SK_SaleInvoiceD_ReceiptD is excluded, so each
            ' detail is offered until it has been linked once.
            SqlStr_Select_ &= "AND (A.RowID NOT IN(SELECT SIDRD.SK_ReceiptD_ID FROM SK_SaleInvoiceD_ReceiptD SIDRD))" + vbCrLf
            If SC_UserInfo_ID_Transferee_ <> -1 Then
                SqlStr_Select_ &= "AND (A.SC_UserInfo_ID_Transferee = @SC_UserInfo_ID_Transferee)" + vbCrLf
            End If
            If SK_Fix_UrgencyType_ID_ <> -1 Then
                SqlStr_Select_ &= "AND (A.SK_Fix_UrgencyType_ID = @SK_Fix_UrgencyType_ID)" + vbCrLf
            End If
            If SK_Specialist_ID_ <> -1 Then
                SqlStr_Select_ &= "AND (A.SK_Specialist_ID = @SK_Specialist_ID)" + vbCrLf
            End If
            If GN_Person_GN_Fix_PersonType_ID_ <> -1 Then
                SqlStr_Select_ &= "AND (RH.GN_Person_GN_Fix_PersonType_ID = @GN_Person_GN_Fix_PersonType_ID)" + vbCrLf
            End If
            Select Case SearchDocs_
                Case ERP_Common.Enums.SearchDocs.ReceiptFDate
                    SqlStr_Select_ &= "AND (RH.ReceiptFDate BETWEEN @FDate_1 AND @FDate_2 )" + vbCrLf
                Case ERP_Common.Enums.SearchDocs.ReceiptNo
                    SqlStr_Select_ &= "AND (RH.DocNo BETWEEN @DocNo_1 AND @DocNo_2 )" + vbCrLf
                Case ERP_Common.Enums.SearchDocs.All
            End Select

            SqlStr_Select_ &= "" + FilterByIsActive_ + vbCrLf

            Dim Sql_Str_Final As String = ""
            Sql_Str_Final &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " + vbCrLf
            Sql_Str_Final &= "SELECT * FROM " & vbCrLf
            Sql_Str_Final &= "(" & SqlStr_Select_ & ")Q" & vbCrLf
            Sql_Str_Final &= "WHERE (1=1) " + vbCrLf
            Sql_Str_Final &= "" & Where_ + vbCrLf
            Sql_Str_Final &= "" + vbCrLf

            Cn_.Open()
            Cmd_.Connection = Cn_
            Cmd_.CommandType = CommandType.Text
            Cmd_.CommandText = Sql_Str_Final
            With Cmd_
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@SC_UserInfo_ID_Transferee", SC_UserInfo_ID_Transferee_)
                .Parameters.AddWithValue("@SK_Fix_UrgencyType_ID", SK_Fix_UrgencyType_ID_)
                .Parameters.AddWithValue("@SK_Specialist_ID", SK_Specialist_ID_)
                .Parameters.AddWithValue("@GN_Person_GN_Fix_PersonType_ID", GN_Person_GN_Fix_PersonType_ID_)
                .Parameters.AddWithValue("@FDate_1", FDate_1_)
                .Parameters.AddWithValue("@FDate_2", FDate_2_)
                .Parameters.AddWithValue("@DocNo_1", DocNo_1_)
                .Parameters.AddWithValue("@DocNo_2", DocNo_2_)
            End With
            Da_.SelectCommand = Cmd_
            Da_.Fill(Ds_)

        Catch ex As SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_For_SaleInvoiceD"
            Throw
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_For_SaleInvoiceD"
            Throw
        Finally
            Cmd_.Dispose()
            Da_.Dispose()

            If Cn_.State = ConnectionState.Open Then
                Cn_.Close()
            End If
        End Try

        Return Ds_.Tables(0)

    End Function

    ''' <summary>
    ''' Like Select_All_2__, but always limited to untransferred details. The outsourcing and
    ''' specialist states are chosen by two three-way enums instead of DontShow_ flags, and there
    ''' are no certificate or invoice exclusions. The IsActive condition is again added last.
    ''' </summary>
    Public Function Select_Report(IsActive_ As ERP_Common.Enums.IsActive _
        , SC_UserInfo_ID_Transferee_ As Integer _
        , SK_Fix_UrgencyType_ID_ As Long _
        , SK_Specialist_ID_ As Long _
        , GN_Person_GN_Fix_PersonType_ID_ As Long _
        , FDate_1_ As String _
        , FDate_2_ As String _
        , DocNo_1_ As Long _
        , DocNo_2_ As Long _
        , SearchDocs_ As ERP_Common.Enums.SearchDocs _
        , IsAssignedToSpecialist_Filter_ As IsAssignedToSpecialist_Filter _
        , IsOutsourc_Filter_ As IsOutsourc_Filter _
        , Where_ As String _
        ) As DataTable

        Dim Ds_ As New DataSet
        Dim Da_ As New SqlClient.SqlDataAdapter
        Dim Cn_ As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Cmd_ As New SqlClient.SqlCommand

        Try
            Dim FilterByIsActive_ As String = ""

            Select Case IsActive_
                Case ERP_Common.Enums.IsActive.All 'All
                    FilterByIsActive_ = ""
                Case ERP_Common.Enums.IsActive.Active 'Active
                    FilterByIsActive_ = "and (A.IsActive=1)"
                Case ERP_Common.Enums.IsActive.NotActive 'NotActive
                    FilterByIsActive_ = "and (A.IsActive=0)"
            End Select

            Dim SqlStr_Select_ As String = ""
            SqlStr_Select_ &= "SELECT A.*" + vbCrLf
            SqlStr_Select_ &= ",RH.ReceiptFDate" + vbCrLf
            SqlStr_Select_ &= ",RH.ReceiptDate" + vbCrLf
            SqlStr_Select_ &= ",RH.DocNo" + vbCrLf
            SqlStr_Select_ &= ",U3.RowName AS SC_UserInfo_ID_Transferee_N" + vbCrLf
            SqlStr_Select_ &= ",FUT.Caption AS SK_Fix_UrgencyType_ID_N" + vbCrLf
            SqlStr_Select_ &= ",L.RowName AS SK_Laboratory_ID_N" + vbCrLf
            SqlStr_Select_ &= ",S.RowName AS SK_Specialist_ID_N" + vbCrLf
            SqlStr_Select_ &= ",PFPTC.RowCode AS GN_Person_GN_Fix_PersonType_ID_Contractor_C" + vbCrLf
            SqlStr_Select_ &= ",P.RowName AS GN_Person_GN_Fix_PersonType_ID_Contractor_N" + vbCrLf
            SqlStr_Select_ &= ",PFPT.RowCode AS GN_Person_GN_Fix_PersonType_ID_C" + vbCrLf
            SqlStr_Select_ &= ",P_2.RowName AS GN_Person_GN_Fix_PersonType_ID_N" + vbCrLf
            SqlStr_Select_ &= ",U1.RowName AS InsertedBy_N" + vbCrLf
            SqlStr_Select_ &= ",U2.RowName AS UpdatedBy_N" + vbCrLf
            SqlStr_Select_ &= "FROM SK_ReceiptD A " & vbCrLf
            SqlStr_Select_ &= "LEFT JOIN SC_UserInfo U3 ON A.SC_UserInfo_ID_Transferee = U3.RowID" + vbCrLf
            SqlStr_Select_ &= "LEFT JOIN SK_Fix_UrgencyType FUT ON A.SK_Fix_UrgencyType_ID = FUT.RowID" + vbCrLf
            SqlStr_Select_ &= "LEFT JOIN SK_Laboratory L ON A.SK_Laboratory_ID = L.RowID" + vbCrLf
            SqlStr_Select_ &= "LEFT JOIN SK_Specialist S ON A.SK_Specialist_ID = S.RowID" + vbCrLf
            SqlStr_Select_ &= "LEFT JOIN GN_Person_GN_Fix_PersonType PFPTC ON A.GN_Person_GN_Fix_PersonType_ID_Contractor = PFPTC.RowID" + vbCrLf
            SqlStr_Select_ &= "LEFT JOIN GN_Person P ON PFPTC.GN_Person_ID = P.RowID" + vbCrLf
            SqlStr_Select_ &= "LEFT JOIN SK_ReceiptH RH ON A.SK_ReceiptH_ID = RH.RowID" + vbCrLf
            SqlStr_Select_ &= "LEFT JOIN GN_Person_GN_Fix_PersonType PFPT ON RH.GN_Person_GN_Fix_PersonType_ID = PFPT.RowID" + vbCrLf
            SqlStr_Select_ &= "LEFT JOIN GN_Person P_2 ON PFPT.GN_Person_ID = P_2.RowID" + vbCrLf
            SqlStr_Select_ &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" + vbCrLf
            SqlStr_Select_ &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" + vbCrLf
            SqlStr_Select_ &= "WHERE (1=1)" + vbCrLf
            SqlStr_Select_ &= "AND (A.GN_Company_ID = @GN_Company_ID)" + vbCrLf
            ' Transferred details never appear in this report, whatever the two enum filters ask
            ' for.
            SqlStr_Select_ &= "AND (A.IsTransfered = 'False')" + vbCrLf
            ' IsOutsourc_Filter value 1 keeps only rows with IsOutsourc True, value 2 only rows
            ' with it False, and value 0 adds nothing. Example: outsourcing value 1 with
            ' specialist value 2 lists outsourced items that are not assigned to a specialist.
            Select Case IsOutsourc_Filter_
                Case IsOutsourc_Filter.فقط_برون_سپاری_شده_ها
                    SqlStr_Select_ &= "AND (A.IsOutsourc = 'True')" + vbCrLf
                Case IsOutsourc_Filter.برون_سپاری_نشده_ها
                    SqlStr_Select_ &= "AND (A.IsOutsourc = 'False')" + vbCrLf
                Case IsOutsourc_Filter.نمایش_همه
            End Select
            ' Same three-way scheme applied to IsAssignedToSpecialist, independently of the
            ' outsourcing choice above.
            Select Case IsAssignedToSpecialist_Filter_
                Case IsAssignedToSpecialist_Filter.فقط_تخصیص_داده_شده_ها
                    SqlStr_Select_ &= "AND (A.IsAssignedToSpecialist = 'True')" + vbCrLf
                Case IsAssignedToSpecialist_Filter.تخصیص_داده_نشده_ها
                    SqlStr_Select_ &= "AND (A.IsAssignedToSpecialist = 'False')" + vbCrLf
                Case IsAssignedToSpecialist_Filter.نمایش_همه
            End Select
            If SC_UserInfo_ID_Transferee_ <> -1 Then
                SqlStr_Select_ &= "AND (A.SC_UserInfo_ID_Transferee = @SC_UserInfo_ID_Transferee)" + vbCrLf
            End If
            If SK_Fix_UrgencyType_ID_ <> -1 Then
                SqlStr_Select_ &= "AND (A.SK_Fix_UrgencyType_ID = @SK_Fix_UrgencyType_ID)" + vbCrLf
            End If
            If SK_Specialist_ID_ <> -1 Then
                SqlStr_Select_ &= "AND (A.SK_Specialist_ID = @SK_Specialist_ID)" + vbCrLf
            End If
            If GN_Person_GN_Fix_PersonType_ID_ <> -1 Then
                SqlStr_Select_ &= "AND (RH.GN_Person_GN_Fix_PersonType_ID = @GN_Person_GN_Fix_PersonType_ID)" + vbCrLf
            End If
            Select Case SearchDocs_
                Case ERP_Common.Enums.SearchDocs.ReceiptFDate
                    SqlStr_Select_ &= "AND (RH.ReceiptFDate BETWEEN @FDate_1 AND @FDate_2 )" + vbCrLf
                Case ERP_Common.Enums.SearchDocs.ReceiptNo
                    SqlStr_Select_ &= "AND (RH.DocNo BETWEEN @DocNo_1 AND @DocNo_2 )" + vbCrLf
                Case ERP_Common.Enums.SearchDocs.All
            End Select
            ' The IsActive text is appended after the enum and range conditions, so it narrows
            ' whatever they selected.
            SqlStr_Select_ &= "" + FilterByIsActive_ + vbCrLf

            Dim Sql_Str_Final As String = ""
            Sql_Str_Final &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " + vbCrLf
            Sql_Str_Final &= "SELECT * FROM " & vbCrLf
            Sql_Str_Final &= "(" & SqlStr_Select_ & ")Q" & vbCrLf
            Sql_Str_Final &= "WHERE (1=1) " + vbCrLf
            Sql_Str_Final &= "" & Where_ + vbCrLf
            Sql_Str_Final &= "" + vbCrLf

            Cn_.Open()
            Cmd_.Connection = Cn_
            Cmd_.CommandType = CommandType.Text
            Cmd_.CommandText = Sql_Str_Final
            With Cmd_
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@SC_UserInfo_ID_Transferee", SC_UserInfo_ID_Transferee_)
                .Parameters.AddWithValue("@SK_Fix_UrgencyType_ID", SK_Fix_UrgencyType_ID_)
                .Parameters.AddWithValue("@SK_Specialist_ID", SK_Specialist_ID_)
                .Parameters.AddWithValue("@GN_Person_GN_Fix_PersonType_ID", GN_Person_GN_Fix_PersonType_ID_)
                .Parameters.AddWithValue("@FDate_1", FDate_1_)
                .Parameters.AddWithValue("@FDate_2", FDate_2_)
                .Parameters.AddWithValue("@DocNo_1", DocNo_1_)
                .Parameters.AddWithValue("@DocNo_2", DocNo_2_)
            End With
            Da_.SelectCommand = Cmd_
            Da_.Fill(Ds_)

        Catch ex As SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_For_SaleInvoiceD"
            Throw
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_For_SaleInvoiceD"
            Throw
        Finally
            Cmd_.Dispose()
            Da_.Dispose()

            If Cn_.State = ConnectionState.Open Then
                Cn_.Close()
            End If
        End Try

        Return Ds_.Tables(0)

    End Function

    ''' <summary>
    ''' Returns True when no other row of the current company has this ItemNo. It compares the raw
    ''' value and the two variants produced by GetFarsi and GetArabic. RowID_ is excluded so that an
    ''' edited row does not clash with itself; for a new row, pass a RowID that matches no row. An
    ''' exception leaves Result_ False, so a failed check reads as not unique.
    ''' </summary>
    Public Function IsUnique_ItemNo(ItemNo_ As String, RowID_ As Long) As Boolean

        Dim Result_ As Boolean = False
        Dim Cn_ As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Cmd_ As New SqlClient.SqlCommand

        Try
            Dim SqlStr_ As String = ""
            ' READ UNCOMMITTED makes the check count rows that another session has inserted but
            ' not committed. A pending insert of the same ItemNo therefore already makes the value
            ' not unique.
            SqlStr_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " + vbCrLf
            SqlStr_ &= "SELECT COUNT(*) " + vbCrLf
            SqlStr_ &= "FROM SK_ReceiptD A" + vbCrLf
            SqlStr_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" + vbCrLf
            ' The OR group is in parentheses so that the company and RowID conditions apply to all
            ' three comparisons.
            SqlStr_ &= "AND ((A.ItemNo = @ItemNo)" + vbCrLf
            SqlStr_ &= "OR (A.ItemNo = @ItemNo_Farsi)" + vbCrLf
            SqlStr_ &= "OR (A.ItemNo = @ItemNo_Arabic))" + vbCrLf
            SqlStr_ &= "AND (A.RowID <> @RowID)" + vbCrLf
            SqlStr_ &= "" + vbCrLf
            Cn_.Open()
            Cmd_.Connection = Cn_
            ' 2000 seconds, the timeout used by every scalar lookup below.
            Cmd_.CommandTimeout = 2000
            Cmd_.CommandType = CommandType.Text
            Cmd_.CommandText = SqlStr_
            With Cmd_
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@ItemNo", ItemNo_)
                ' Both variants are derived from the same input by WelmeviaLibrary and bound
                ' separately, so the stored column is compared with three values in one query.
                .Parameters.AddWithValue("@ItemNo_Farsi", WelmeviaLibrary.WelmeviaValidation.Validating.GetFarsi(ItemNo_))
                .Parameters.AddWithValue("@ItemNo_Arabic", WelmeviaLibrary.WelmeviaValidation.Validating.GetArabic(ItemNo_))
                .Parameters.AddWithValue("@RowID", RowID_)
            End With

            ' COUNT(*) yields one row. GetNumericValue turns the scalar into a number, with 0 as
            ' its fallback.
            Dim Count_ As Long = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(Cmd_.ExecuteScalar, 0)

            If Count_ = 0 Then
                Result_ = True
            Else
                Result_ = False
            End If

        Catch ex As SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "IsUnique_ItemNo"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "IsUnique_ItemNo"
        Finally
            ' The command reference is dropped rather than disposed, and the connection is closed
            ' even when Open succeeded and the query then failed.
            Cmd_ = Nothing
            If Cn_.State = ConnectionState.Open Then
                Cn_.Close()
            End If
        End Try

        Return Result_

    End Function

    ''' <summary>
    ''' Same check as IsUnique_ItemNo, applied to ItemCode within the current company and excluding
    ''' RowID_. Any exception also yields False here.
    ''' </summary>
    Public Function IsUnique_ItemCode(ItemCode_ As String, RowID_ As Long) As Boolean

        Dim Result_ As Boolean = False
        Dim Cn_ As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Cmd_ As New SqlClient.SqlCommand

        Try
            Dim SqlStr_ As String = ""
            SqlStr_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " + vbCrLf
            SqlStr_ &= "SELECT COUNT(*) " + vbCrLf
            SqlStr_ &= "FROM SK_ReceiptD A" + vbCrLf
            SqlStr_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" + vbCrLf
            ' Parenthesised like the ItemNo check, so a clash on any of the three forms counts
            ' only inside this company and outside RowID_.
            SqlStr_ &= "AND ((A.ItemCode = @ItemCode)" + vbCrLf
            SqlStr_ &= "OR (A.ItemCode = @ItemCode_Farsi)" + vbCrLf
            SqlStr_ &= "OR (A.ItemCode = @ItemCode_Arabic))" + vbCrLf
            SqlStr_ &= "AND (A.RowID <> @RowID)" + vbCrLf
            SqlStr_ &= "" + vbCrLf
            Cn_.Open()
            Cmd_.Connection = Cn_
            Cmd_.CommandTimeout = 2000
            Cmd_.CommandType = CommandType.Text
            Cmd_.CommandText = SqlStr_
            With Cmd_
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@ItemCode", ItemCode_)
                .Parameters.AddWithValue("@ItemCode_Farsi", WelmeviaLibrary.WelmeviaValidation.Validating.GetFarsi(ItemCode_))
                .Parameters.AddWithValue("@ItemCode_Arabic", WelmeviaLibrary.WelmeviaValidation.Validating.GetArabic(ItemCode_))
                .Parameters.AddWithValue("@RowID", RowID_)
            End With

            Dim Count_ As Long = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(Cmd_.ExecuteScalar, 0)

            If Count_ = 0 Then
                Result_ = True
            Else
                Result_ = False
            End If

        Catch ex As SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "IsUnique_ItemCode"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "IsUnique_ItemCode"
        Finally
            Cmd_ = Nothing
            If Cn_.State = ConnectionState.Open Then
                Cn_.Close()
            End If
        End Try

        Return Result_

    End Function

    ''' <summary>
    ''' Proposes the next ItemNo for a header as DocNo-NN. DocNo is the value returned by
    ''' SK_ReceiptH.Get_DocNo, and NN is the header's detail count plus one. If that value already
    ''' exists under the same header, it keeps incrementing until a free one is found. Example: with
    ''' 57-01, 57-02 and 57-04 left after 57-03 was deleted, the count 3 gives 57-04, which is
    ''' taken, so the result is 57-05. Nothing is reserved, and uniqueness is only checked within
    ''' the header.
    ''' </summary>
    Public Function Get_New_ItemNo(SK_ReceiptH_ID_ As Long) As String

        Dim Result_ As String = ""
        Dim Cn_ As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Cmd_ As New SqlClient.SqlCommand

        Try

            ' A separate SK_ReceiptH instance made with the parameterless constructor. Only its
            ' Get_DocNo result is used, and it is joined here as text.
            Dim SK_ReceiptH_ As New SK_ReceiptH

            Dim DocNo_ As String = SK_ReceiptH_.Get_DocNo(SK_ReceiptH_ID_)

            Dim SqlStr_ As String = ""
            SqlStr_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " + vbCrLf
            ' Unlike Get_Count and Update_SummurizeInHeader, this count is restricted to the
            ' current company.
            SqlStr_ &= "SELECT COUNT(*)" + vbCrLf
            SqlStr_ &= "FROM SK_ReceiptD A" + vbCrLf
            SqlStr_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" + vbCrLf
            SqlStr_ &= "AND (A.SK_ReceiptH_ID = @SK_ReceiptH_ID)" + vbCrLf
            SqlStr_ &= "" + vbCrLf
            Cn_.Open()
            Cmd_.Connection = Cn_
            Cmd_.CommandTimeout = 2000
            Cmd_.CommandType = CommandType.Text
            Cmd_.CommandText = SqlStr_
            With Cmd_
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@SK_ReceiptH_ID", SK_ReceiptH_ID_)
            End With

            Dim Count_ As Integer = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(Cmd_.ExecuteScalar, 0)
            ' ToString("00") pads to two digits but never truncates. A count of 8 gives the suffix
            ' 09, and a count of 99 gives 100.
            Result_ = DocNo_ & "-" & (Count_ + 1).ToString("00")
            ' The same command is reused. Its text changes, but the company and header parameters
            ' already added stay bound, and @ItemNo is added once; inside the loop only its Value
            ' changes.
            Cmd_.CommandText = "SELECT COUNT(*) FROM SK_ReceiptD A WHERE (A.GN_Company_ID = @GN_Company_ID) AND (A.SK_ReceiptH_ID = @SK_ReceiptH_ID) AND (A.ItemNo = @ItemNo)"
            Cmd_.Parameters.AddWithValue("@ItemNo", Result_)
            ' Each pass costs one round trip. The loop stops at the first candidate that has no
            ' matching row under this header.
            While WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(Cmd_.ExecuteScalar, 0) > 0
                Count_ += 1
                Result_ = DocNo_ & "-" & (Count_ + 1).ToString("00")
                Cmd_.Parameters("@ItemNo").Value = Result_
            End While

        Catch ex As SqlClient.SqlException
            ' If an exception hits inside the loop, Result_ already holds the last candidate
            ' tried, and that is what the method returns. An exception before the first candidate
            ' leaves Result_ at its initial value.
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_New_ItemNo"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_New_ItemNo"
        Finally
            Cmd_ = Nothing
            If Cn_.State = ConnectionState.Open Then
                Cn_.Close()
            End If
        End Try

        Return Result_

    End Function

    ''' <summary>
    ''' Same numbering as Get_New_ItemNo, but DocNo goes through CLng first, so leading zeros
    ''' vanish. Example: DocNo "0057" with 3 details gives 57-04 instead of 0057-04. A DocNo that
    ''' CLng cannot convert throws before any candidate is formed; the error goes to Err_ and
    ''' Result_ keeps its initial value.
    ''' </summary>
    Public Function Get_New_ItemNo_SecondMechanisem(SK_ReceiptH_ID_ As Long) As String

        Dim Result_ As String = ""
        Dim Cn_ As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Cmd_ As New SqlClient.SqlCommand

        Try

            ' The SK_ReceiptH instance exists only for this call and is not kept.
            Dim DocNo_ As String = (New SK_ReceiptH).Get_DocNo(SK_ReceiptH_ID_)

            Dim SqlStr_ As String = ""
            SqlStr_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " + vbCrLf
            SqlStr_ &= "SELECT COUNT(*)" + vbCrLf
            SqlStr_ &= "FROM SK_ReceiptD A" + vbCrLf
            SqlStr_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" + vbCrLf
            SqlStr_ &= "AND (A.SK_ReceiptH_ID = @SK_ReceiptH_ID)" + vbCrLf
            SqlStr_ &= "" + vbCrLf
            Cn_.Open()
            Cmd_.Connection = Cn_
            Cmd_.CommandTimeout = 2000
            Cmd_.CommandType = CommandType.Text
            Cmd_.CommandText = SqlStr_
            With Cmd_
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@SK_ReceiptH_ID", SK_ReceiptH_ID_)
            End With

            Dim Count_ As Integer = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(Cmd_.ExecuteScalar, 0)
            ' The existence check below compares exact strings. An item numbered by Get_New_ItemNo
            ' with a zero-padded DocNo does not collide with the unpadded form made here.
            Result_ = CLng(DocNo_) & "-" & (Count_ + 1).ToString("00")
            Cmd_.CommandText = "SELECT COUNT(*) FROM SK_ReceiptD A WHERE (A.GN_Company_ID = @GN_Company_ID) AND (A.SK_ReceiptH_ID = @SK_ReceiptH_ID) AND (A.ItemNo = @ItemNo)"
            ' Same reuse of one command as in Get_New_ItemNo: the text is swapped, and only
            ' @ItemNo's value changes on each retry.
            Cmd_.Parameters.AddWithValue("@ItemNo", Result_)
            While WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(Cmd_.ExecuteScalar, 0) > 0
                Count_ += 1
                Result_ = CLng(DocNo_) & "-" & (Count_ + 1).ToString("00")
                Cmd_.Parameters("@ItemNo").Value = Result_
            End While

        Catch ex As SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_New_ItemNo_SecondMechanisem"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_New_ItemNo_SecondMechanisem"
        Finally
            Cmd_ = Nothing
            If Cn_.State = ConnectionState.Open Then
                Cn_.Close()
            End If
        End Try

        Return Result_

    End Function

    ''' <summary>
    ''' Reads the header ID of one detail. -1 is the fallback given to GetNumericValue and also what
    ''' an exception leaves in Result_, so callers can treat -1 as no answer. ExecuteScalar returns
    ''' Nothing when no row has RowID_.
    ''' </summary>
    Public Function Get_SK_ReceiptH_ID(RowID_ As Long) As Long

        Dim Result_ As Long = -1
        Dim Cn_ As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Cmd_ As New SqlClient.SqlCommand

        Try

            Dim StrQuery_ As String = ""
            StrQuery_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " + vbCrLf
            StrQuery_ &= "SELECT A.SK_ReceiptH_ID " + vbCrLf
            StrQuery_ &= "FROM SK_ReceiptD A" + vbCrLf
            StrQuery_ &= "WHERE (A.RowID = @RowID)" + vbCrLf
            StrQuery_ &= "" + vbCrLf
            Cn_.Open()
            Cmd_.Connection = Cn_
            Cmd_.CommandTimeout = 2000
            Cmd_.CommandType = CommandType.Text
            Cmd_.CommandText = StrQuery_
            Cmd_.Parameters.AddWithValue("@RowID", RowID_)

            ' The scalar is converted by GetNumericValue with -1 as the fallback.
            Result_ = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(Cmd_.ExecuteScalar, -1)

        Catch ex As SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_SK_ReceiptH_ID"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_SK_ReceiptH_ID"
        Finally
            Cmd_ = Nothing
            If Cn_.State = ConnectionState.Open Then
                Cn_.Close()
            End If
        End Try

        Return Result_

    End Function

    ''' <summary>
    ''' Returns the specialist of one detail, with -1 as the fallback. A -1 passed back to Insert_,
    ''' Update_ or Update_SK_Specialist_ID is stored as NULL, so the result can be round-tripped
    ''' unchanged.
    ''' </summary>
    Public Function Get_SK_Specialist_ID(RowID_ As Long) As Long

        Dim Result_ As Long = -1
        Dim Cn_ As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Cmd_ As New SqlClient.SqlCommand

        Try

            Dim StrQuery_ As String = ""
            StrQuery_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " + vbCrLf
            StrQuery_ &= "SELECT A.SK_Specialist_ID " + vbCrLf
            StrQuery_ &= "FROM SK_ReceiptD A" + vbCrLf
            StrQuery_ &= "WHERE (A.RowID = @RowID)" + vbCrLf
            StrQuery_ &= "" + vbCrLf
            Cn_.Open()
            Cmd_.Connection = Cn_
            Cmd_.CommandTimeout = 2000
            Cmd_.CommandType = CommandType.Text
            Cmd_.CommandText = StrQuery_
            Cmd_.Parameters.AddWithValue("@RowID", RowID_)

            Result_ = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(Cmd_.ExecuteScalar, -1)

        Catch ex As SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_SK_Specialist_ID"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_SK_Specialist_ID"
        Finally
            Cmd_ = Nothing
            If Cn_.State = ConnectionState.Open Then
                Cn_.Close()
            End If
        End Try

        Return Result_

    End Function

    ''' <summary>
    ''' Reads the contractor person-type reference of one detail. As with the specialist, a -1
    ''' result passed back to Insert_ or Update_ is stored as NULL.
    ''' </summary>
    Public Function Get_GN_Person_GN_Fix_PersonType_ID_Contractor(RowID_ As Long) As Long

        Dim Result_ As Long = -1
        Dim Cn_ As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Cmd_ As New SqlClient.SqlCommand

        Try

            Dim StrQuery_ As String = ""
            StrQuery_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " + vbCrLf
            StrQuery_ &= "SELECT A.GN_Person_GN_Fix_PersonType_ID_Contractor " + vbCrLf
            StrQuery_ &= "FROM SK_ReceiptD A" + vbCrLf
            StrQuery_ &= "WHERE (A.RowID = @RowID)" + vbCrLf
            StrQuery_ &= "" + vbCrLf
            Cn_.Open()
            Cmd_.Connection = Cn_
            Cmd_.CommandTimeout = 2000
            Cmd_.CommandType = CommandType.Text
            Cmd_.CommandText = StrQuery_
            Cmd_.Parameters.AddWithValue("@RowID", RowID_)

            Result_ = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(Cmd_.ExecuteScalar, -1)

        Catch ex As SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_GN_Person_GN_Fix_PersonType_ID_Contractor"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_GN_Person_GN_Fix_PersonType_ID_Contractor"
        Finally
            Cmd_ = Nothing
            If Cn_.State = ConnectionState.Open Then
                Cn_.Close()
            End If
        End Try

        Return Result_

    End Function

    ''' <summary>
    ''' Single-column lookup for GN_Person_GN_Fix_PersonType_ID_Certificate, with the same -1
    ''' convention and round trip through Insert_ and Update_.
    ''' </summary>
    Public Function Get_GN_Person_GN_Fix_PersonType_ID_Certificate(RowID_ As Long) As Long

        Dim Result_ As Long = -1
        Dim Cn_ As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Cmd_ As New SqlClient.SqlCommand

        Try

            Dim StrQuery_ As String = ""
            StrQuery_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " + vbCrLf
            StrQuery_ &= "SELECT A.GN_Person_GN_Fix_PersonType_ID_Certificate " + vbCrLf
            StrQuery_ &= "FROM SK_ReceiptD A" + vbCrLf
            StrQuery_ &= "WHERE (A.RowID = @RowID)" + vbCrLf
            StrQuery_ &= "" + vbCrLf
            Cn_.Open()
            Cmd_.Connection = Cn_
            Cmd_.CommandTimeout = 2000
            Cmd_.CommandType = CommandType.Text
            Cmd_.CommandText = StrQuery_
            Cmd_.Parameters.AddWithValue("@RowID", RowID_)

            Result_ = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(Cmd_.ExecuteScalar, -1)

        Catch ex As SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_GN_Person_GN_Fix_PersonType_ID_Certificate"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_GN_Person_GN_Fix_PersonType_ID_Certificate"
        Finally
            Cmd_ = Nothing
            If Cn_.State = ConnectionState.Open Then
                Cn_.Close()
            End If
        End Try

        Return Result_

    End Function

    ''' <summary>
    ''' Counts a header's details without a company filter, the same count that
    ''' Update_SummurizeInHeader writes into CountDetail. It reads on a fresh connection under READ
    ''' UNCOMMITTED, so the count can include another transaction's pending rows. COUNT(*) always
    ''' yields a row, so -1 points to an exception recorded in Err_.
    ''' </summary>
    Public Function Get_Count(SK_ReceiptH_ID_ As Long) As Integer
        Dim Result_ As Integer = -1

        Dim Cn_ As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Cmd_ As New SqlClient.SqlCommand

        Try

            Dim StrQuery_ As String = ""
            StrQuery_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " + vbCrLf
            StrQuery_ &= "SELECT COUNT(*) " + vbCrLf
            StrQuery_ &= "FROM SK_ReceiptD A" + vbCrLf
            StrQuery_ &= "WHERE (A.SK_ReceiptH_ID = @SK_ReceiptH_ID)" + vbCrLf
            StrQuery_ &= "" + vbCrLf
            Cn_.Open()
            Cmd_.Connection = Cn_
            Cmd_.CommandTimeout = 2000
            Cmd_.CommandType = CommandType.Text
            Cmd_.CommandText = StrQuery_
            Cmd_.Parameters.AddWithValue("@SK_ReceiptH_ID", SK_ReceiptH_ID_)

            ' The -1 fallback here only matters if the scalar cannot be converted. A header with
            ' no details yields 0.
            Result_ = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(Cmd_.ExecuteScalar, -1)

        Catch ex As SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_Count"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_Count"
        Finally
            Cmd_ = Nothing
            If Cn_.State = ConnectionState.Open Then
                Cn_.Close()
            End If
        End Try

        Return Result_

    End Function

    ''' <summary>
    ''' Returns the ItemNo of one detail. When no row matches or the value is NULL, it returns the
    ''' fallback given to GetStringValue, which is also what an exception leaves.
    ''' </summary>
    Public Function Get_ItemNo(RowID_ As Long) As String
        Dim Result_ As String = ""

        Dim Cn_ As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Cmd_ As New SqlClient.SqlCommand

        Try

            Dim StrQuery_ As String = ""
            StrQuery_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " + vbCrLf
            StrQuery_ &= "SELECT A.ItemNo " + vbCrLf
            StrQuery_ &= "FROM SK_ReceiptD A" + vbCrLf
            StrQuery_ &= "WHERE (A.RowID = @RowID)" + vbCrLf
            StrQuery_ &= "" + vbCrLf
            Cn_.Open()
            Cmd_.Connection = Cn_
            Cmd_.CommandTimeout = 2000
            Cmd_.CommandType = CommandType.Text
            Cmd_.CommandText = StrQuery_
            Cmd_.Parameters.AddWithValue("@RowID", RowID_)

            Result_ = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(Cmd_.ExecuteScalar, "")

        Catch ex As SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_ItemNo"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_ItemNo"
        Finally
            Cmd_ = Nothing
            If Cn_.State = ConnectionState.Open Then
                Cn_.Close()
            End If
        End Try

        Return Result_

    End Function

    ''' <summary>
    ''' Finds a detail by exact ItemNo across all companies. TOP (1) has no ORDER BY, so when
    ''' several rows share the value, the query does not fix which one is returned. -1 covers no
    ''' match and errors.
    ''' </summary>
    Public Function Get_RowID_By_ItemNo(ItemNo_ As String) As Long
        Dim Result_ As Long = -1

        Dim Cn_ As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Cmd_ As New SqlClient.SqlCommand

        Try

            Dim StrQuery_ As String = ""
            StrQuery_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " + vbCrLf
            ' The comparison uses only the raw ItemNo, without the GetFarsi and GetArabic variants
            ' that IsUnique_ItemNo also checks.
            StrQuery_ &= "SELECT TOP (1) A.RowID" + vbCrLf
            StrQuery_ &= "FROM SK_ReceiptD A" + vbCrLf
            StrQuery_ &= "WHERE (A.ItemNo = @ItemNo)" + vbCrLf
            StrQuery_ &= "" + vbCrLf
            Cn_.Open()
            Cmd_.Connection = Cn_
            Cmd_.CommandTimeout = 2000
            Cmd_.CommandType = CommandType.Text
            Cmd_.CommandText = StrQuery_
            Cmd_.Parameters.AddWithValue("@ItemNo", ItemNo_)

            Result_ = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(Cmd_.ExecuteScalar, -1)

        Catch ex As SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_RowID_By_ItemNo"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_RowID_By_ItemNo"
        Finally
            Cmd_ = Nothing
            If Cn_.State = ConnectionState.Open Then
                Cn_.Close()
            End If
        End Try

        Return Result_

    End Function

    ''' <summary>
    ''' Finds a detail by exact ItemSerial across all companies. When several rows share the serial,
    ''' ORDER BY RowID DESC makes TOP (1) return the one with the highest RowID.
    ''' </summary>
    Public Function Get_RowID_By_ItemSerial(ItemSerial_ As String) As Long
        Dim Result_ As Long = -1

        Dim Cn_ As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Cmd_ As New SqlClient.SqlCommand

        Try

            Dim StrQuery_ As String = ""
            StrQuery_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " + vbCrLf
            StrQuery_ &= "SELECT TOP (1) A.RowID" + vbCrLf
            StrQuery_ &= "FROM SK_ReceiptD A" + vbCrLf
            StrQuery_ &= "WHERE (A.ItemSerial = @ItemSerial)" + vbCrLf
            ' This ordering makes the result deterministic for duplicate serials, unlike the
            ' ItemNo lookup above.
            StrQuery_ &= "ORDER BY RowID DESC " + vbCrLf
            StrQuery_ &= "" + vbCrLf
            Cn_.Open()
            Cmd_.Connection = Cn_
            Cmd_.CommandTimeout = 2000
            Cmd_.CommandType = CommandType.Text
            Cmd_.CommandText = StrQuery_
            Cmd_.Parameters.AddWithValue("@ItemSerial", ItemSerial_)

            Result_ = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(Cmd_.ExecuteScalar, -1)

        Catch ex As SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_RowID_By_ItemSerial"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_RowID_By_ItemSerial"
        Finally
            Cmd_ = Nothing
            If Cn_.State = ConnectionState.Open Then
                Cn_.Close()
            End If
        End Try

        Return Result_

    End Function

    ''' <summary>
    ''' Same lookup by exact ItemCode across all companies, returning the highest RowID among
    ''' matches or -1.
    ''' </summary>
    Public Function Get_RowID_By_ItemCode(ItemCode_ As String) As Long
        Dim Result_ As Long = -1

        Dim Cn_ As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Cmd_ As New SqlClient.SqlCommand

        Try

            Dim StrQuery_ As String = ""
            StrQuery_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " + vbCrLf
            StrQuery_ &= "SELECT TOP (1) A.RowID" + vbCrLf
            StrQuery_ &= "FROM SK_ReceiptD A" + vbCrLf
            StrQuery_ &= "WHERE (A.ItemCode = @ItemCode)" + vbCrLf
            ' Highest RowID wins when codes repeat. IsUnique_ItemCode is what prevents repeats
            ' within one company.
            StrQuery_ &= "ORDER BY RowID DESC " + vbCrLf
            StrQuery_ &= "" + vbCrLf
            Cn_.Open()
            Cmd_.Connection = Cn_
            Cmd_.CommandTimeout = 2000
            Cmd_.CommandType = CommandType.Text
            Cmd_.CommandText = StrQuery_
            Cmd_.Parameters.AddWithValue("@ItemCode", ItemCode_)

            Result_ = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(Cmd_.ExecuteScalar, -1)

        Catch ex As SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_RowID_By_ItemCode"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_RowID_By_ItemCode"
        Finally
            Cmd_ = Nothing
            If Cn_.State = ConnectionState.Open Then
                Cn_.Close()
            End If
        End Try

        Return Result_

    End Function

    ''' <summary>
    ''' Counts details, across all companies, that have no SK_CertificateH row and belong to the
    ''' given specialist. Passing -1 widens the count to every detail with any specialist set.
    ''' Example: -1 counts all rows with a non-NULL SK_Specialist_ID, while 5 counts only those with
    ''' specialist 5. A result of -1 means an exception was recorded.
    ''' </summary>
    Public Function Get_Count_By_SK_Specialist_ID_1(SK_Specialist_ID_ As Long) As Integer
        Dim Result_ As Integer = -1

        Dim Cn_ As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Cmd_ As New SqlClient.SqlCommand

        Try

            Dim StrQuery_ As String = ""
            StrQuery_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " + vbCrLf
            StrQuery_ &= "SELECT COUNT(*) " + vbCrLf
            StrQuery_ &= "FROM SK_ReceiptD A" + vbCrLf
            StrQuery_ &= "WHERE (1=1)" + vbCrLf
            ' -1 is the same sentinel that the write methods store as NULL, so IS NOT NULL here
            ' selects the rows that do have a specialist.
            If SK_Specialist_ID_ = -1 Then
                StrQuery_ &= "AND (A.SK_Specialist_ID IS NOT NULL)" + vbCrLf
            Else
                StrQuery_ &= "AND (A.SK_Specialist_ID = @SK_Specialist_ID)" + vbCrLf
            End If
            ' Items that already have a certificate header are left out, so the count covers only
            ' work not yet certified.
            StrQuery_ &= "AND (A.RowID NOT IN(SELECT CH.SK_ReceiptD_ID FROM SK_CertificateH CH))" + vbCrLf
            StrQuery_ &= "" + vbCrLf
            Cn_.Open()
            Cmd_.Connection = Cn_
            Cmd_.CommandTimeout = 2000
            Cmd_.CommandType = CommandType.Text
            Cmd_.CommandText = StrQuery_
            ' Added even when the text has no @SK_Specialist_ID. An unused parameter does not
            ' change the query.
            Cmd_.Parameters.AddWithValue("@SK_Specialist_ID", SK_Specialist_ID_)

            Result_ = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(Cmd_.ExecuteScalar, -1)

        Catch ex As SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_Count_By_SK_Specialist_ID_1"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_Count_By_SK_Specialist_ID_1"
        Finally
            Cmd_ = Nothing
            If Cn_.State = ConnectionState.Open Then
                Cn_.Close()
            End If
        End Try

        Return Result_

    End Function

#End Region

#Region "Check Functions"

    ''' <summary>
    ''' Treats the row as editable when Select_By_RowID finds it. Only existence is checked:
    ''' IsTransfered, a certificate or an invoice link do not block editing here. With IsShowErrMsg_
    ''' True, a failure is shown through Err_.MsgErr.
    ''' </summary>
    Public Function CanEdit(RowID_ As Long, IsShowErrMsg_ As Boolean) As Boolean

        Dim Result_ As Boolean = False

        ' Clears Err_ first so that a message left by an earlier call cannot be shown or read as
        ' this check's result.
        PublicVariables.Err_.ClearErr()

        ' Select_By_RowID rethrows, so a database failure escapes this method as an exception
        ' instead of a False result. Err_ then holds that error, recorded after ClearErr.
        If Select_By_RowID(RowID_).Rows.Count = 0 Then
            PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
        Else
            Result_ = True
        End If

        ' The message is shown only when the check failed and the caller asked for it. Otherwise
        ' it stays in Err_ for the caller to read or display.
        If Result_ = False And IsShowErrMsg_ = True Then PublicVariables.Err_.MsgErr()

        Return Result_

    End Function

    ''' <summary>
    ''' Same existence test as CanEdit, with a delete-specific message. References from
    ''' SK_CertificateH or the invoice tables are not consulted here.
    ''' </summary>
    Public Function CanDelete(RowID_ As Long, IsShowErrMsg_ As Boolean) As Boolean

        Dim Result_ As Boolean = False

        PublicVariables.Err_.ClearErr()

        If Select_By_RowID(RowID_).Rows.Count = 0 Then
            PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
        Else
            Result_ = True
        End If

        ' Same rule as CanEdit: the message is displayed only on failure and only when
        ' IsShowErrMsg_ is True.
        If Result_ = False And IsShowErrMsg_ = True Then PublicVariables.Err_.MsgErr()

        Return Result_

    End Function

#End Region

#Region "Structures & Enums"

    ''' <summary>
    ''' Three-way choice for Select_Report's outsourcing filter: 0 adds no condition, 1 requires
    ''' IsOutsourc True, and 2 requires it False. A stored or passed integer selects the filter
    ''' through these values, so renumbering them changes what existing values mean.
    ''' </summary>
    Public Enum IsOutsourc_Filter
        نمایش_همه = 0
        فقط_برون_سپاری_شده_ها = 1
        برون_سپاری_نشده_ها = 2
    End Enum

    ''' <summary>
    ''' Three-way choice for Select_Report's specialist filter, numbered like IsOutsourc_Filter: 0
    ''' adds nothing, 1 requires IsAssignedToSpecialist True, and 2 requires it False.
    ''' </summary>
    Public Enum IsAssignedToSpecialist_Filter
        نمایش_همه = 0
        فقط_تخصیص_داده_شده_ها = 1
        تخصیص_داده_نشده_ها = 2
    End Enum

#End Region

#Region "Table Fields"

    ''' <summary>
    ''' Table name passed to every SQL builder call in this class. The hand-written queries spell
    ''' SK_ReceiptD out literally, so renaming the table means changing both.
    ''' </summary>
    Public Const TableName_ As String = "SK_ReceiptD"
    ''' <summary>
    ''' Column names used in the field arrays and conditions. The builders receive these strings as
    ''' the column list, so each must equal the database column name exactly.
    ''' </summary>
    Public Const RowID As String = "RowID"
    Public Const GN_Company_ID As String = "GN_Company_ID"
    Public Const SK_ReceiptH_ID As String = "SK_ReceiptH_ID"
    Public Const SC_UserInfo_ID_Transferee As String = "SC_UserInfo_ID_Transferee"
    Public Const SK_Fix_UrgencyType_ID As String = "SK_Fix_UrgencyType_ID"
    Public Const SK_Laboratory_ID As String = "SK_Laboratory_ID"
    Public Const SK_Specialist_ID As String = "SK_Specialist_ID"
    Public Const ItemNo As String = "ItemNo"
    Public Const ItemName As String = "ItemName"
    Public Const ItemSerial As String = "ItemSerial"
    Public Const ItemModel As String = "ItemModel"
    Public Const ItemCode As String = "ItemCode"
    Public Const ItemManufacturer As String = "ItemManufacturer"
    Public Const Calibration As String = "Calibration"
    Public Const Repair As String = "Repair"
    Public Const Test As String = "Test"
    Public Const ApproximateFDateOfReturnItem As String = "ApproximateFDateOfReturnItem"
    Public Const ApproximateDateOfReturnItem As String = "ApproximateDateOfReturnItem"
    Public Const ScopeOfWork As String = "ScopeOfWork"
    Public Const CustomerRequest As String = "CustomerRequest"
    Public Const WorkPerformedByTheLaboratory As String = "WorkPerformedByTheLaboratory"
    Public Const SpecialistDesc As String = "SpecialistDesc"
    Public Const IsAssignedToSpecialist As String = "IsAssignedToSpecialist"
    Public Const AssignedToSpecialistFDate As String = "AssignedToSpecialistFDate"
    Public Const GN_Person_GN_Fix_PersonType_ID_Contractor As String = "GN_Person_GN_Fix_PersonType_ID_Contractor"
    Public Const IsOutsourc As String = "IsOutsourc"
    Public Const OutsourcingDesc As String = "OutsourcingDesc"
    Public Const OutsourcingFDate As String = "OutsourcingFDate"
    Public Const OutsourcingDate As String = "OutsourcingDate"
    ''' <summary>
    ''' Written only by Insert_, with the client time string taken at insertion. None of the update
    ''' methods include it.
    ''' </summary>
    Public Const OutsourcingFTime As String = "OutsourcingFTime"
    Public Const OutsourcingApproximateFDateOfReturn As String = "OutsourcingApproximateFDateOfReturn"
    Public Const OutsourcingApproximateDateOfReturn As String = "OutsourcingApproximateDateOfReturn"
    Public Const OutsourcingDeliveredFDate As String = "OutsourcingDeliveredFDate"
    Public Const OutsourcingDeliveredDate As String = "OutsourcingDeliveredDate"
    Public Const OutsourcingDeliveredFTime As String = "OutsourcingDeliveredFTime"
    Public Const IsDelivered As String = "IsDelivered"
    Public Const DeliverFDate As String = "DeliverFDate"
    Public Const DeliverDesc As String = "DeliverDesc"
    Public Const GN_Person_GN_Fix_PersonType_ID_Certificate As String = "GN_Person_GN_Fix_PersonType_ID_Certificate"
    Public Const HasDueDate As String = "HasDueDate"
    Public Const Belongings As String = "Belongings"
    Public Const IsActive As String = "IsActive"
    Public Const RowDesc As String = "RowDesc"
    Public Const InsertedBy As String = "InsertedBy"
    Public Const UpdatedBy As String = "UpdatedBy"
    Public Const FDateInsert As String = "FDateInsert"
    Public Const FDateUpdate As String = "FDateUpdate"
    Public Const FTimeInsert As String = "FTimeInsert"
    Public Const FTimeUpdate As String = "FTimeUpdate"
    Public Const InsertServerDateTime As String = "InsertServerDateTime"
    Public Const UpdateServerDateTime As String = "UpdateServerDateTime"
    ''' <summary>
    ''' Raised by one on every call to Update_, Update_SK_Specialist_ID, Update_InCertificatePage_
    ''' and Update_OneField, through the marked expression. Insert_ does not set it.
    ''' </summary>
    Public Const RowUpdateVersion As String = "RowUpdateVersion"
    Public Const UniqueIdentifierValue As String = "UniqueIdentifierValue"
    Public Const IsTransfered As String = "IsTransfered "

#End Region

End Class
End Namespace
