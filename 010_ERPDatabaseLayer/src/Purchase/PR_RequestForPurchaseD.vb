Imports System.Data.SqlClient
Imports WelmeviaLibrary.WelmeviaSQL
Imports WelmeviaLibrary.WelmeviaValidation

Namespace Purchase
''' <summary>
''' Data access for purchase-request detail lines. Write methods run on the caller's Connection and
''' Transaction, so several writes can commit or roll back together. Read methods open their own
''' short-lived connection from the shared connection string. A line whose good has type 2 gets
''' child component rows, which point back to it through PR_RequestForPurchaseD_ID. Failures never
''' propagate: every catch fills ERP_Common.PublicVariables.Err_ and the method returns False, -1 or
''' an empty table.
''' </summary>
Public Class PR_RequestForPurchaseD
#Region "Fields Of Table "
    ''' <summary>
    ''' Prefix for ErrRutine, so a logged error reads as this class's full name followed by the
    ''' failing method name.
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Purchase.PR_RequestForPurchaseD."
    ''' <summary>
    ''' Passed to SQL_Builder and to Get_RowID_By_UniqueIdentifier, so it must match the physical
    ''' table name used in the hand-written SELECT texts below.
    ''' </summary>
    Public Const TableName_ As String = "PR_RequestForPurchaseD"

    Public Const RowID As String = "RowID"
    Public Const GN_Company_ID As String = "GN_Company_ID"

    ''' <summary>
    ''' Link from a detail line to its request header. Component rows copy the header id of the line
    ''' they belong to, so header-level queries and counts reach them too.
    ''' </summary>
    Public Const PR_RequestForPurchaseH_ID As String = "PR_RequestForPurchaseH_ID"
    ''' <summary>
    ''' Self-reference column. It is NULL on a line the user entered and holds the parent line's
    ''' RowID on a generated component row. The selects filter on IS NULL to show only user lines.
    ''' </summary>
    Public Const PR_RequestForPurchaseD_ID As String = "PR_RequestForPurchaseD_ID"
    Public Const CM_Good_ID As String = "CM_Good_ID"
    Public Const CM_GoodTechnicalNoH_ID As String = "CM_GoodTechnicalNoH_ID"
    Public Const CM_MeasureUnit_ID As String = "CM_MeasureUnit_ID"
    Public Const Quantity As String = "Quantity"
    Public Const UnitPrice As String = "UnitPrice"
    Public Const TotalPrice As String = "TotalPrice"
    Public Const FDateNeed As String = "FDateNeed"
    ''' <summary>
    ''' NotAccepted, NotAcceptedReason and QuantityAccepted together record the purchasing decision.
    ''' The three Update_* methods that touch them always write all three, so at most one of the two
    ''' decisions is recorded at a time.
    ''' </summary>
    Public Const NotAccepted As String = "NotAccepted"
    Public Const NotAcceptedReason As String = "NotAcceptedReason"
    Public Const QuantityAccepted As String = "QuantityAccepted"

    Public Const RowDesc As String = "RowDesc"
    ''' <summary>
    ''' A GUID string written with each insert. Insert_ uses it to find the RowID of the row it just
    ''' created, because Insert_2 does not return the identity.
    ''' </summary>
    Public Const UniqueIdentifierValue As String = "UniqueIdentifierValue"
#End Region
    ''' <summary>
    ''' Shared by every write command. The caller must assign it, together with Connection, before
    ''' calling Insert_, Update_* or Delete_*, and must commit or roll back afterwards.
    ''' </summary>
    Dim Transaction_ As SqlTransaction
    Public Property Transaction() As SqlTransaction
        Get
            Return Transaction_
        End Get
        Set(ByVal value As SqlTransaction)
            Transaction_ = value
        End Set
    End Property
    ''' <summary>
    ''' Must be the connection that owns Transaction. A command whose transaction belongs to a
    ''' different connection fails in ExecuteNonQuery, and the catch reports the failure as a False
    ''' return.
    ''' </summary>
    Dim Connection_ As SqlConnection
    Public Property Connection() As SqlConnection
        Get
            Return Connection_
        End Get
        Set(ByVal value As SqlConnection)
            Connection_ = value
        End Set
    End Property
    ''' <summary>
    ''' Use this constructor for writes, so that every command joins the caller's transaction.
    ''' </summary>
    Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
        'Constructor
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub
    ''' <summary>
    ''' Leaves Connection and Transaction as Nothing. The select and Get_* methods still work
    ''' because they open their own connections, but write methods fail until both properties are
    ''' set.
    ''' </summary>
    Public Sub New()
        'Constructor
    End Sub
#Region "Insert Function"
    ''' <summary>
    ''' Inserts one request line. If its good is type 2 (judged by Get_CM_Fix_GoodType1_ID), it also
    ''' inserts one child row for each component of that good. Each child's quantity is scaled by
    ''' the parent quantity. It returns False as soon as any insert fails. Rows already written stay
    ''' in the caller's transaction, so the caller must roll back.
    ''' </summary>
    Public Function Insert_(ByVal PR_RequestForPurchaseH_ID_ As Long _
                            , ByVal CM_Good_ID_ As Long _
                            , ByVal CM_GoodTechnicalNoH_ID_ As Object _
                            , ByVal CM_MeasureUnit_ID_ As Long _
                            , ByVal PR_RequestForPurchaseD_ID_ As Object _
                            , ByVal Quantity_ As Decimal _
                            , ByVal UnitPrice_ As Decimal _
                            , ByVal RowDesc_ As String _
                            , ByVal UniqueIdentifierValue_ As String _
                            ) As Boolean
        Dim ReturnValue As Boolean = False
        Try
            ' The parent row goes in first because its RowID is needed as the
            ' PR_RequestForPurchaseD_ID of every component row.
            If Insert_2(PR_RequestForPurchaseH_ID_, CM_Good_ID_, CM_GoodTechnicalNoH_ID_, CM_MeasureUnit_ID_ _
                    , PR_RequestForPurchaseD_ID_, Quantity_, UnitPrice_, RowDesc_, UniqueIdentifierValue_) = False Then GoTo ExitFunction

            ' Finds the new parent's RowID through the GUID the caller passed. Callers must
            ' therefore give each insert a distinct UniqueIdentifierValue_, or the lookup can
            ' return another row.
            Dim PR_RequestForPurchaseD_ID As Long = ERP_DatabaseLayer.General.Functions.Get_RowID_By_UniqueIdentifier(TableName_, UniqueIdentifierValue_)

            Dim BCM_Good As New ERP_DatabaseLayer.CommodityManagement.CM_Good

            ' Only goods of type 2 expand into components. Other goods insert a single row and
            ' skip straight to success.
            If (BCM_Good.Get_CM_Fix_GoodType1_ID(CM_Good_ID_) = 2) Then
                Dim BCM_GoodComponents As New ERP_DatabaseLayer.CommodityManagement.CM_GoodComponents()
                ' Loads the component definition of the good, one row per component, with its
                ' component good, measure unit and per-unit quantity.
                Dim Table As DataTable = BCM_GoodComponents.Select_All(CM_Good_ID_, "")

                For IndRow As Integer = 0 To Table.Rows.Count - 1
                    ' The component good's id comes from the component table's
                    ' CM_Good_ID_Component column, and -1 is passed as the fallback value.
                    Dim Component_CM_Good_ID As Long = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(Table.Rows(IndRow).Item("CM_Good_ID_Component"), -1)
                    ' Reads the component's own measure unit through the CM_MeasureUnit_ID
                    ' column-name constant, which matches the column name in the component table.
                    Dim Component_CM_MeasureUnit_ID As Long = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(Table.Rows(IndRow).Item(CM_MeasureUnit_ID), -1)
                    Dim ComponentQuantity As Decimal = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(Table.Rows(IndRow).Item("ComponentQuantity"), -1)

                    ' Every component row gets a fresh GUID, so their UniqueIdentifierValue never
                    ' collides with the parent's.
                    Dim UniqueIdentifierValueC_ As String = ERP_DatabaseLayer.General.Functions.Get_UniqueIdentifier.ToString
                    ' Component quantity scales with the ordered amount. For example, 3 units of
                    ' the parent at 2.5 per unit requests 3 × 2.5 = 7.5 of that component.
                    Dim Quantity_C As Decimal = Quantity_ * ComponentQuantity

                    ' Component rows carry no technical number (-1, which Insert_2 turns into
                    ' NULL), a unit price of 0 (so TotalPrice is 0) and an empty description.
                    ' Their value therefore stays on the parent line.
                    If Insert_2(PR_RequestForPurchaseH_ID_, Component_CM_Good_ID, -1, Component_CM_MeasureUnit_ID _
                                , PR_RequestForPurchaseD_ID, Quantity_C, 0, "", UniqueIdentifierValueC_) = False Then GoTo ExitFunction
                Next
            End If
            ReturnValue = True
        Catch ex As SqlException
            ' SqlException details go to the global error holder. ErrNumber joins the VB error
            ' number and the SQL error code with a slash.
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Insert_"
            End With
        Catch ex As Exception
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Insert_"
            End With
        End Try
ExitFunction:
        Return ReturnValue
    End Function
    ''' <summary>
    ''' Writes exactly one row. The column-name array FN and the value array FV are paired by
    ''' position, so any column added here must be added at the same index in both arrays.
    ''' </summary>
    Private Function Insert_2(ByVal PR_RequestForPurchaseH_ID_ As Long _
                            , ByVal CM_Good_ID_ As Long _
                            , ByVal CM_GoodTechnicalNoH_ID_ As Object _
                            , ByVal CM_MeasureUnit_ID_ As Long _
                            , ByVal PR_RequestForPurchaseD_ID_ As Object _
                            , ByVal Quantity_ As Decimal _
                            , ByVal UnitPrice_ As Decimal _
                            , ByVal RowDesc_ As String _
                            , ByVal UniqueIdentifierValue_ As String _
                            ) As Boolean
        Dim ReturnValue As Boolean = False
        Dim Command As New SqlClient.SqlCommand

        Try
            ' -1 is the "none" sentinel for the two nullable foreign keys. It becomes DBNull so
            ' the column is stored as NULL rather than as -1. The parameters are Object so they
            ' can hold DBNull afterwards.
            If CM_GoodTechnicalNoH_ID_ = -1 Then CM_GoodTechnicalNoH_ID_ = DBNull.Value
            ' Callers pass -1 for a user line and the parent's RowID for a component row. That
            ' value is what marks a row as a component.
            If PR_RequestForPurchaseD_ID_ = -1 Then PR_RequestForPurchaseD_ID_ = DBNull.Value
            ' TotalPrice is stored rather than computed on read. For example, 4 × 12.5 = 50. Any
            ' later change to Quantity or UnitPrice must rewrite it too, as Update_2 does.
            Dim TotalPrice_ As Decimal = Quantity_ * UnitPrice_

            ' The company id is taken from the session's current company, not from the caller.
            ' Every read filters on the company the same way.
            Dim GN_Company_ID_ As Integer = ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID

            Dim FN As Object() = {GN_Company_ID, PR_RequestForPurchaseH_ID, CM_Good_ID, CM_MeasureUnit_ID, Quantity, UnitPrice, TotalPrice, _
                                  CM_GoodTechnicalNoH_ID, PR_RequestForPurchaseD_ID, RowDesc, UniqueIdentifierValue _
                                 }
            Dim FV As Object() = {GN_Company_ID_, PR_RequestForPurchaseH_ID_, CM_Good_ID_, CM_MeasureUnit_ID_, Quantity_, UnitPrice_, TotalPrice_, _
                                  CM_GoodTechnicalNoH_ID_, PR_RequestForPurchaseD_ID_, RowDesc_, UniqueIdentifierValue_ _
                                 }
            ' SQL_Builder turns the name and value arrays into an INSERT command. The connection
            ' and transaction are attached afterwards, so they must be set before ExecuteNonQuery.
            Command = SQL_Builder.Build_Insert_Command(TableName_, FN, FV)

            Command.Connection = Connection_
            Command.Transaction = Transaction_
            ' Writes allow 300 seconds. The reads below use 2000.
            Command.CommandTimeout = 300
            Command.ExecuteNonQuery()
            ReturnValue = True
        Catch ex As SqlException
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Insert_"
            End With
        Catch ex As Exception
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Insert_"
            End With
        Finally
            ' The command built by SQL_Builder replaces the one created at declaration, and only
            ' the final one is disposed here.
            Command.Dispose()
        End Try
ExitFunction:
        Return ReturnValue
    End Function
#End Region
#Region "Update Function"
    ''' <summary>
    ''' Rewrites a line in place and rebuilds its components. First it deletes all existing
    ''' component rows, then it updates the parent's columns. If the new good is type 2, it inserts
    ''' fresh components scaled by the new quantity. A line that changes from a type-2 good to
    ''' another good therefore ends with no components.
    ''' </summary>
    Public Function Update_(ByVal RowID_ As Long _
                            , ByVal CM_Good_ID_ As Long _
                            , ByVal CM_GoodTechnicalNoH_ID_ As Object _
                            , ByVal CM_MeasureUnit_ID_ As Long _
                            , ByVal Quantity_ As Decimal _
                            , ByVal UnitPrice_ As Decimal _
                            , ByVal RowDesc_ As String _
                            ) As Boolean
        Dim ReturnValue As Boolean = False
        Try
            ' Components are removed before the update because they were scaled from the old good
            ' and quantity. If this step were skipped, the new components would be added next to
            ' stale ones.
            If Delete_2(RowID_) = False Then GoTo ExitFunction
            If Update_2(RowID_, CM_Good_ID_, CM_GoodTechnicalNoH_ID_, CM_MeasureUnit_ID_ _
                             , Quantity_, UnitPrice_, RowDesc_) = False Then GoTo ExitFunction

            Dim BCM_Good As New ERP_DatabaseLayer.CommodityManagement.CM_Good

            If (BCM_Good.Get_CM_Fix_GoodType1_ID(CM_Good_ID_) = 2) Then
                ' The updated line keeps its RowID, so that RowID is the parent id for the
                ' regenerated components.
                Dim PR_RequestForPurchaseD_ID_ As Long = RowID_
                ' The header id is not a parameter here, so it is read back from the stored row.
                ' The read runs on a separate READ UNCOMMITTED connection, so it does not wait on
                ' the rows this transaction has just locked.
                Dim PR_RequestForPurchaseH_ID_ As Long = Get_PR_RequestForPurchaseH_ID(RowID_)
                ' -1 means the row or its header id could not be read. The method stops with False
                ' after the delete and update have already run, leaving the caller to roll back
                ' the transaction.
                If PR_RequestForPurchaseH_ID_ = -1 Then GoTo ExitFunction
                Dim BCM_GoodComponents As New ERP_DatabaseLayer.CommodityManagement.CM_GoodComponents()
                Dim Table As DataTable = BCM_GoodComponents.Select_All(CM_Good_ID_, "")

                For IndRow As Integer = 0 To Table.Rows.Count - 1
                    Dim Component_CM_Good_ID As Long = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(Table.Rows(IndRow).Item("CM_Good_ID_Component"), -1)
                    Dim Component_CM_MeasureUnit_ID As Long = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(Table.Rows(IndRow).Item(CM_MeasureUnit_ID), -1)
                    Dim ComponentQuantity As Decimal = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(Table.Rows(IndRow).Item("ComponentQuantity"), -1)

                    Dim UniqueIdentifierValueC_ As String = ERP_DatabaseLayer.General.Functions.Get_UniqueIdentifier.ToString
                    ' This is the same scaling as in Insert_. For example, a new quantity of 10
                    ' with a per-unit component quantity of 0.5 gives 5.
                    Dim Quantity_C As Decimal = Quantity_ * ComponentQuantity

                    If Insert_2(PR_RequestForPurchaseH_ID_, Component_CM_Good_ID, -1, Component_CM_MeasureUnit_ID _
                                , PR_RequestForPurchaseD_ID_, Quantity_C, 0, "", UniqueIdentifierValueC_) = False Then GoTo ExitFunction
                Next
            End If

            ReturnValue = True
        Catch ex As SqlException
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Update_"
            End With
        Catch ex As Exception
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Update_"
            End With
        End Try
ExitFunction:
        Return ReturnValue
    End Function
    ''' <summary>
    ''' Updates the editable columns of one row by RowID. The header link, the parent link, the GUID
    ''' and the decision columns are left untouched.
    ''' </summary>
    Private Function Update_2(ByVal RowID_ As Long _
                        , ByVal CM_Good_ID_ As Long _
                        , ByVal CM_GoodTechnicalNoH_ID_ As Object _
                        , ByVal CM_MeasureUnit_ID_ As Long _
                        , ByVal Quantity_ As Decimal _
                        , ByVal UnitPrice_ As Decimal _
                        , ByVal RowDesc_ As String _
                        ) As Boolean
        Dim ReturnValue As Boolean = False
        Dim Command As New SqlClient.SqlCommand

        Try
            ' Only the technical number has a -1 sentinel here. The other ids are written as
            ' given.
            If CM_GoodTechnicalNoH_ID_ = -1 Then CM_GoodTechnicalNoH_ID_ = DBNull.Value
            ' TotalPrice is recomputed from the new quantity and price, so it stays consistent
            ' with them.
            Dim TotalPrice_ As Decimal = Quantity_ * UnitPrice_

            Dim FN As Object() = {CM_Good_ID, CM_MeasureUnit_ID, Quantity, UnitPrice, TotalPrice, _
                                  CM_GoodTechnicalNoH_ID, RowDesc _
                                 }
            Dim FV As Object() = {CM_Good_ID_, CM_MeasureUnit_ID_, Quantity_, UnitPrice_, TotalPrice_, _
                                  CM_GoodTechnicalNoH_ID_, RowDesc_ _
                                 }
            ' The WHERE text names @RowID, but SQL_Builder only adds parameters for FN and FV. The
            ' @RowID parameter therefore has to be added by hand after the command is built.
            Command = SQL_Builder.Build_Update_Command(TableName_, FN, FV, "(RowID = @RowID)")
            Command.Connection = Connection_
            Command.Transaction = Transaction_
            Command.CommandTimeout = 300

            ' Without this parameter the command fails because the @RowID named in the filter
            ' would be undeclared.
            Command.Parameters.AddWithValue("@RowID", RowID_)
            Command.ExecuteNonQuery()
            ReturnValue = True
        Catch ex As SqlException
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Update_"
            End With
        Catch ex As Exception
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Update_"
            End With
        Finally
            Command.Dispose()
        End Try
        Return ReturnValue
    End Function

    ''' <summary>
    ''' Sets only the need date of one line. The date is passed as a string and stored as the server
    ''' converts it. Components keep their own FDateNeed.
    ''' </summary>
    Public Function Update_FDateNeed(ByVal RowID_ As Long _
                            , ByVal FDateNeed_ As String _
                            ) As Boolean
        Dim ReturnValue As Boolean = False
        ' Starts as Nothing because the builder creates the command. The Finally block checks for
        ' Nothing, since the builder may throw before assigning it.
        Dim Command As SqlClient.SqlCommand = Nothing

        Try
            Dim FN As Object() = {FDateNeed}
            Dim FV As Object() = {FDateNeed_}
            Command = SQL_Builder.Build_Update_Command(TableName_, FN, FV, "(RowID = @RowID)")
            Command.Connection = Connection_
            Command.Transaction = Transaction_
            Command.CommandTimeout = 300

            Command.Parameters.AddWithValue("@RowID", RowID_)
            Command.ExecuteNonQuery()
            ReturnValue = True
        Catch ex As SqlException
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Update_FDateNeed"
            End With
        Catch ex As Exception
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Update_FDateNeed"
            End With
        Finally
            If Command IsNot Nothing Then Command.Dispose()
        End Try
        Return ReturnValue
    End Function

    ''' <summary>
    ''' Records a rejection. It sets NotAccepted to True, stores the reason and clears
    ''' QuantityAccepted, so a line is never both rejected and accepted.
    ''' </summary>
    Public Function Update_NotAccepted(ByVal RowID_ As Long _
                            , ByVal NotAcceptedReason_ As String _
                            ) As Boolean
        Dim ReturnValue As Boolean = False
        Dim Command As SqlClient.SqlCommand = Nothing

        Try
            Dim FN As Object() = {NotAccepted, NotAcceptedReason, QuantityAccepted}
            ' The order here must follow FN: the True flag, then the reason, then NULL for the
            ' accepted quantity.
            Dim FV As Object() = {True, NotAcceptedReason_, DBNull.Value}
            Command = SQL_Builder.Build_Update_Command(TableName_, FN, FV, "(RowID = @RowID)")
            Command.Connection = Connection_
            Command.Transaction = Transaction_
            Command.CommandTimeout = 300

            Command.Parameters.AddWithValue("@RowID", RowID_)
            Command.ExecuteNonQuery()
            ReturnValue = True
        Catch ex As SqlException
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Update_NotAccepted"
            End With
        Catch ex As Exception
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Update_NotAccepted"
            End With
        Finally
            If Command IsNot Nothing Then Command.Dispose()
        End Try
        Return ReturnValue
    End Function
    ''' <summary>
    ''' Undoes any decision by nulling all three decision columns. Afterwards IsAcceptedOrCanceled
    ''' counts the row as undecided again, so CanEdit and CanDelete allow changes.
    ''' </summary>
    Public Function Update_QuantityAccepted_Or_NotAccepted_To_NULL(ByVal RowID_ As Long _
                        ) As Boolean
        Dim ReturnValue As Boolean = False
        Dim Command As SqlClient.SqlCommand = Nothing

        Try
            Dim FN As Object() = {NotAccepted, NotAcceptedReason, QuantityAccepted}
            Dim FV As Object() = {DBNull.Value, DBNull.Value, DBNull.Value}
            Command = SQL_Builder.Build_Update_Command(TableName_, FN, FV, "(RowID = @RowID)")
            Command.Connection = Connection_
            Command.Transaction = Transaction_
            Command.CommandTimeout = 300

            Command.Parameters.AddWithValue("@RowID", RowID_)
            Command.ExecuteNonQuery()
            ReturnValue = True
        Catch ex As SqlException
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Update_QuantityAccepted_Or_NotAccepted_To_NULL"
            End With
        Catch ex As Exception
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Update_QuantityAccepted_Or_NotAccepted_To_NULL"
            End With
        Finally
            If Command IsNot Nothing Then Command.Dispose()
        End Try
        Return ReturnValue
    End Function
    ''' <summary>
    ''' Records an acceptance with the accepted quantity and clears any earlier rejection and
    ''' reason. It mirrors Update_NotAccepted.
    ''' </summary>
    Public Function Update_QuantityAccepted(ByVal RowID_ As Long _
                            , ByVal QuantityAccepted_ As Decimal _
                            ) As Boolean
        Dim ReturnValue As Boolean = False
        Dim Command As SqlClient.SqlCommand = Nothing

        Try
            Dim FN As Object() = {QuantityAccepted, NotAccepted, NotAcceptedReason}
            Dim FV As Object() = {QuantityAccepted_, DBNull.Value, DBNull.Value}
            Command = SQL_Builder.Build_Update_Command(TableName_, FN, FV, "(RowID = @RowID)")
            Command.Connection = Connection_
            Command.Transaction = Transaction_
            Command.CommandTimeout = 300

            Command.Parameters.AddWithValue("@RowID", RowID_)
            Command.ExecuteNonQuery()
            ReturnValue = True
        Catch ex As SqlException
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Update_QuantityAccepted"
            End With
        Catch ex As Exception
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Update_QuantityAccepted"
            End With
        Finally
            If Command IsNot Nothing Then Command.Dispose()
        End Try
        Return ReturnValue
    End Function

#End Region
#Region "Delete Function"

    ''' <summary>
    ''' Deletes a line together with its component rows.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Long) As Boolean
        Dim ReturnValue As Boolean = False
        Try
            ' The components go first, found by their parent link, so that no component row is
            ' left pointing at a deleted parent.
            If (Delete_2(RowID_) = False) Then GoTo ExitFunction
            If (Delete_3(RowID_) = False) Then GoTo ExitFunction
            ReturnValue = True
        Catch ex As SqlException
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Delete_"
            End With
        Catch ex As Exception
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Delete_"
            End With
        End Try
ExitFunction:
        Return ReturnValue
    End Function
    ''' <summary>
    ''' Deletes every row whose PR_RequestForPurchaseD_ID equals the given RowID, one DELETE each,
    ''' and stops at the first failure. A line with no components deletes nothing and returns True.
    ''' </summary>
    Private Function Delete_2(ByVal PR_RequestForPurchaseD_ID_ As Long) As Boolean
        Dim ReturnValue As Boolean = False
        Try
            ' This read uses its own connection at READ UNCOMMITTED. It therefore also sees
            ' components inserted earlier in the caller's still-open transaction, as when Update_
            ' runs inside the same transaction as Insert_.
            Dim Table As DataTable = Select_All_2(PR_RequestForPurchaseD_ID_, "")

            For IndRow As Integer = 0 To Table.Rows.Count - 1
                ' -1 is passed as the fallback value. A -1 reaching Delete_3 matches no RowID, so
                ' it deletes nothing.
                Dim PR_RequestForPurchaseD_ID As Long = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(Table.Rows(IndRow).Item(RowID), -1)
                If Delete_3(PR_RequestForPurchaseD_ID) = False Then GoTo ExitFunction
            Next

            ReturnValue = True
        Catch ex As SqlException
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Delete_2"
            End With
        Catch ex As Exception
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Delete_2"
            End With
        End Try
ExitFunction:
        Return ReturnValue
    End Function
    ''' <summary>
    ''' Deletes one row matched on RowID through SQL_Builder. It does not touch components, so
    ''' callers wanting a full delete use Delete_.
    ''' </summary>
    Private Function Delete_3(ByVal RowID_ As Long) As Boolean
        Dim ReturnValue As Boolean = False
        Dim Command As New SqlClient.SqlCommand

        Try
            Dim FN As Object() = {RowID}
            Dim FV As Object() = {RowID_}
            Command = SQL_Builder.Build_Delete_Command(TableName_, FN, FV)
            Command.Connection = Connection_
            Command.Transaction = Transaction_
            Command.CommandTimeout = 300

            Command.ExecuteNonQuery()
            ReturnValue = True
        Catch ex As SqlException
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Delete_3"
            End With
        Catch ex As Exception
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Delete_3"
            End With
        Finally
            Command.Dispose()
        End Try
ExitFunction:
        Return ReturnValue
    End Function

    ''' <summary>
    ''' Deletes all lines of one header. Select_All returns only user lines
    ''' (PR_RequestForPurchaseD_ID IS NULL), and each goes through Delete_, so each line's
    ''' components are removed along with it.
    ''' </summary>
    Public Function Delete_4(ByVal PR_RequestForPurchaseH_ID_ As Long) As Boolean
        Dim ReturnValue As Boolean = False
        Try
            Dim Table As DataTable = Select_All(PR_RequestForPurchaseH_ID_, "")

            For IndRow As Integer = 0 To Table.Rows.Count - 1
                Dim PR_RequestForPurchaseD_ID As Long = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(Table.Rows(IndRow).Item(RowID), -1)
                ' Stops at the first failing line. Lines deleted before it stay deleted within the
                ' transaction until the caller commits or rolls back.
                If Delete_(PR_RequestForPurchaseD_ID) = False Then GoTo ExitFunction
            Next

            ReturnValue = True
        Catch ex As SqlException
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Delete_4"
            End With
        Catch ex As Exception
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Delete_4"
            End With
        End Try
ExitFunction:
        Return ReturnValue
    End Function
#End Region
#Region "Select Function"
    ''' <summary>
    ''' Returns the raw row for a RowID, with no joined names. The result is an empty table if
    ''' nothing matches or the query fails.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable
        Dim Table As New DataTable
        Dim DataAdapter As New SqlClient.SqlDataAdapter
        Dim DataSet As New DataSet
        ' Reads do not use the Transaction property. They open a fresh connection from the shared
        ' connection string and close it in Finally.
        Dim Connection As New SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim Command As New SqlCommand

        Try
            Connection.Open()
            Command = SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
            Command.Connection = Connection
            Command.CommandTimeout = 2000
            Command.Parameters.AddWithValue("@RowID", RowID_)

            DataAdapter.SelectCommand = Command
            DataAdapter.Fill(DataSet)
            Table = DataSet.Tables(0)
        Catch ex As SqlException
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
        Catch ex As Exception
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
        Finally
            Command.Dispose()
            DataAdapter.Dispose()
            If Connection.State = ConnectionState.Open Then Connection.Close()
        End Try
        Return Table
    End Function
    ''' <summary>
    ''' Lists the user lines of one header with display columns: the barcode in the company's
    ''' default coding system, the good and unit names, the technical number, and Count_DocD, which
    ''' holds the number of component rows under each line. Where_ is appended as raw SQL.
    ''' </summary>
    Public Function Select_All(ByVal PR_RequestForPurchaseH_ID_ As Long, ByVal Where_ As String) As DataTable
        Dim Table As New DataTable
        Dim DataAdapter As New SqlClient.SqlDataAdapter
        Dim DataSet As New DataSet
        Dim Connection As New SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim Command As New SqlCommand

        Try
            Dim SQLCommand_Code As String = ""
            ' Picks the company's default coding system once, so the barcode join returns at most
            ' that system's code. If no default exists, the variable stays NULL and Barcode comes
            ' back NULL.
            SQLCommand_Code &= "DECLARE @CM_CodingSystems_ID AS INT" & vbCrLf _
                            & "SELECT @CM_CodingSystems_ID = CS.RowID" & vbCrLf _
                            & "FROM CM_CodingSystems CS" & vbCrLf _
                            & "WHERE (CS.IsDefault = 1)" & vbCrLf _
                            & "AND (CS.GN_Company_ID = @GN_Company_ID)" & vbCrLf _
                            & "" & vbCrLf

            Dim SQLCommand_Select As String = ""
            SQLCommand_Select &= "SELECT A.*" & vbCrLf _
                            & ",ISNULL(A.NotAccepted,0) AS NotAccepted_Bit" & vbCrLf _
                            & ",GC.Barcode" & vbCrLf _
                            & ",G.RowName AS CM_Good_ID_N" & vbCrLf _
                            & ",MU.RowName AS CM_MeasureUnit_ID_N" & vbCrLf _
                            & ",GTNH.TechnicalNo" & vbCrLf _
                            & ",(SELECT COUNT(*) FROM PR_RequestForPurchaseD DD WHERE (DD.PR_RequestForPurchaseD_ID = A.RowID)) AS Count_DocD" & vbCrLf _
                            & "FROM PR_RequestForPurchaseD A " & vbCrLf _
                            & "LEFT JOIN CM_Good G ON A.CM_Good_ID = G.RowID" & vbCrLf _
                            & "LEFT JOIN CM_GoodCodes GC ON A.CM_Good_ID = GC.CM_Good_ID AND GC.CM_CodingSystems_ID = @CM_CodingSystems_ID" & vbCrLf _
                            & "LEFT JOIN CM_MeasureUnit MU ON A.CM_MeasureUnit_ID = MU.RowID" & vbCrLf _
                            & "LEFT JOIN CM_GoodTechnicalNoH GTNH ON A.CM_GoodTechnicalNoH_ID = GTNH.RowID" & vbCrLf _
                            & "WHERE (A.PR_RequestForPurchaseH_ID = @PR_RequestForPurchaseH_ID)" & vbCrLf _
                            & "AND (A.PR_RequestForPurchaseD_ID IS NULL)" & vbCrLf _
                            & ""

            Dim SQLSelect As String = ""
            ' Dirty reads avoid waiting on locks held by open write transactions, at the cost of
            ' possibly returning uncommitted rows.
            SQLSelect &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SQLSelect &= SQLCommand_Code & vbCrLf
            SQLSelect &= "SELECT * FROM " & vbCrLf
            ' Wrapping the query in Q lets Where_ filter on computed aliases such as
            ' NotAccepted_Bit and CM_Good_ID_N.
            SQLSelect &= "(" & SQLCommand_Select & ")Q" & vbCrLf
            SQLSelect &= "WHERE (1=1) " & vbCrLf
            ' Where_ must be empty or begin with AND, because it follows WHERE (1=1) directly.
            SQLSelect &= Where_ & vbCrLf
            SQLSelect &= "" & vbCrLf

            Connection.Open()
            Command.Connection = Connection
            Command.CommandTimeout = 2000

            Command.CommandType = CommandType.Text
            Command.CommandText = SQLSelect

            With Command
                .Parameters.AddWithValue("@PR_RequestForPurchaseH_ID", PR_RequestForPurchaseH_ID_)
                ' The company parameter feeds only the coding-system lookup. The rows themselves
                ' are filtered by header id alone.
                .Parameters.AddWithValue("@GN_Company_ID", ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID)
            End With

            DataAdapter.SelectCommand = Command
            DataAdapter.Fill(DataSet)
            Table = DataSet.Tables(0)
        Catch ex As SqlException
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_All"
            End With
        Catch ex As Exception
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_All"
            End With
        Finally
            Command.Dispose()
            DataAdapter.Dispose()
            If Connection.State = ConnectionState.Open Then Connection.Close()
        End Try
        Return Table
    End Function
    ''' <summary>
    ''' This select matches Select_All, but it returns the component rows whose parent is the given
    ''' line instead of the top-level lines of a header, and it has no NotAccepted_Bit column.
    ''' Delete_2 relies on it to find the components to remove.
    ''' </summary>
    Public Function Select_All_2(ByVal PR_RequestForPurchaseD_ID_ As Long, ByVal Where_ As String) As DataTable
        Dim Table As New DataTable
        Dim DataAdapter As New SqlClient.SqlDataAdapter
        Dim DataSet As New DataSet
        Dim Connection As New SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim Command As New SqlCommand

        Try
            Dim SQLCommand_Code As String = ""
            SQLCommand_Code &= "DECLARE @CM_CodingSystems_ID AS INT" & vbCrLf _
                            & "SELECT @CM_CodingSystems_ID = CS.RowID" & vbCrLf _
                            & "FROM CM_CodingSystems CS" & vbCrLf _
                            & "WHERE (CS.IsDefault = 1)" & vbCrLf _
                            & "AND (CS.GN_Company_ID = @GN_Company_ID)" & vbCrLf _
                            & "" & vbCrLf

            Dim SQLCommand_Select As String = ""
            SQLCommand_Select &= "SELECT A.*" & vbCrLf _
                            & ",GC.Barcode" & vbCrLf _
                            & ",G.RowName AS CM_Good_ID_N" & vbCrLf _
                            & ",MU.RowName AS CM_MeasureUnit_ID_N" & vbCrLf _
                            & ",GTNH.TechnicalNo" & vbCrLf _
                            & ",(SELECT COUNT(*) FROM PR_RequestForPurchaseD DD WHERE (DD.PR_RequestForPurchaseD_ID = A.RowID)) AS Count_DocD" & vbCrLf _
                            & "FROM PR_RequestForPurchaseD A " & vbCrLf _
                            & "LEFT JOIN CM_Good G ON A.CM_Good_ID = G.RowID" & vbCrLf _
                            & "LEFT JOIN CM_GoodCodes GC ON A.CM_Good_ID = GC.CM_Good_ID AND GC.CM_CodingSystems_ID = @CM_CodingSystems_ID" & vbCrLf _
                            & "LEFT JOIN CM_MeasureUnit MU ON A.CM_MeasureUnit_ID = MU.RowID" & vbCrLf _
                            & "LEFT JOIN CM_GoodTechnicalNoH GTNH ON A.CM_GoodTechnicalNoH_ID = GTNH.RowID" & vbCrLf _
                            & "WHERE (A.PR_RequestForPurchaseD_ID = @PR_RequestForPurchaseD_ID)" & vbCrLf _
                            & "" & vbCrLf

            Dim SQLSelect As String = ""
            SQLSelect &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SQLSelect &= SQLCommand_Code & vbCrLf
            SQLSelect &= "SELECT * FROM " & vbCrLf
            SQLSelect &= "(" & SQLCommand_Select & ")Q" & vbCrLf
            SQLSelect &= "WHERE (1=1) " & vbCrLf
            SQLSelect &= Where_ & vbCrLf
            SQLSelect &= "" & vbCrLf

            Connection.Open()
            Command.Connection = Connection
            Command.CommandTimeout = 2000

            Command.CommandType = CommandType.Text
            Command.CommandText = SQLSelect

            With Command
                .Parameters.AddWithValue("@PR_RequestForPurchaseD_ID", PR_RequestForPurchaseD_ID_)
                .Parameters.AddWithValue("@GN_Company_ID", ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID)
            End With

            DataAdapter.SelectCommand = Command
            DataAdapter.Fill(DataSet)
            Table = DataSet.Tables(0)
        Catch ex As SqlException
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_All_2"
            End With
        Catch ex As Exception
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_All_2"
            End With
        Finally
            Command.Dispose()
            DataAdapter.Dispose()
            If Connection.State = ConnectionState.Open Then Connection.Close()
        End Try
        Return Table
    End Function


    ''' <summary>
    ''' Reads the header id of one line. It returns -1 when the row is missing or the column is
    ''' NULL, and on any error.
    ''' </summary>
    Public Function Get_PR_RequestForPurchaseH_ID(ByVal RowID_ As Long) As Long
        Dim ReturnValue As Long = -1
        Dim Connection As New SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim Command As New SqlCommand
        Try
            Dim SQLSelect As String = ""
            SQLSelect &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SQLSelect &= "SELECT PR_RequestForPurchaseH_ID " & vbCrLf
            SQLSelect &= "FROM PR_RequestForPurchaseD A" & vbCrLf
            SQLSelect &= "WHERE (A.RowID = @RowID)" & vbCrLf
            SQLSelect &= "" & vbCrLf

            Connection.Open()
            Command.Connection = Connection
            Command.CommandTimeout = 2000
            Command.CommandType = CommandType.Text
            Command.CommandText = SQLSelect
            Command.Parameters.AddWithValue("@RowID", RowID_)

            ReturnValue = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(Command.ExecuteScalar, -1)
        Catch ex As SqlException
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_PR_RequestForPurchaseH_ID"
            End With
        Catch ex As Exception
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Get_PR_RequestForPurchaseH_ID"
            End With
        Finally
            Command = Nothing
            If Connection.State = ConnectionState.Open Then Connection.Close()
        End Try
        Return ReturnValue
    End Function
    ''' <summary>
    ''' This lookup matches the one above, but it reads the good id and returns -1 when there is no
    ''' value.
    ''' </summary>
    Public Function Get_CM_Good_ID(ByVal RowID_ As Long) As Long
        Dim ReturnValue As Long = -1
        Dim Connection As New SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim Command As New SqlCommand
        Try
            Dim SQLSelect As String = ""
            SQLSelect &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SQLSelect &= "SELECT CM_Good_ID " & vbCrLf
            SQLSelect &= "FROM PR_RequestForPurchaseD A" & vbCrLf
            SQLSelect &= "WHERE (A.RowID = @RowID)" & vbCrLf
            SQLSelect &= "" & vbCrLf

            Connection.Open()
            Command.Connection = Connection
            Command.CommandTimeout = 2000
            Command.CommandType = CommandType.Text
            Command.CommandText = SQLSelect
            Command.Parameters.AddWithValue("@RowID", RowID_)

            ReturnValue = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(Command.ExecuteScalar, -1)
        Catch ex As SqlException
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_CM_Good_ID"
            End With
        Catch ex As Exception
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Get_CM_Good_ID"
            End With
        Finally
            Command = Nothing
            If Connection.State = ConnectionState.Open Then Connection.Close()
        End Try
        Return ReturnValue
    End Function
    ''' <summary>
    ''' This lookup matches the ones above, but it reads the technical-number header id. A stored
    ''' NULL comes back as -1, the same sentinel that Insert_2 and Update_2 turn into NULL.
    ''' </summary>
    Public Function Get_CM_GoodTechnicalNoH_ID(ByVal RowID_ As Long) As Long
        Dim ReturnValue As Long = -1
        Dim Connection As New SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim Command As New SqlCommand
        Try
            Dim SQLSelect As String = ""
            SQLSelect &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SQLSelect &= "SELECT CM_GoodTechnicalNoH_ID " & vbCrLf
            SQLSelect &= "FROM PR_RequestForPurchaseD A" & vbCrLf
            SQLSelect &= "WHERE (A.RowID = @RowID)" & vbCrLf
            SQLSelect &= "" & vbCrLf

            Connection.Open()
            Command.Connection = Connection
            Command.CommandTimeout = 2000
            Command.CommandType = CommandType.Text
            Command.CommandText = SQLSelect
            Command.Parameters.AddWithValue("@RowID", RowID_)

            ReturnValue = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(Command.ExecuteScalar, -1)
        Catch ex As SqlException
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_CM_GoodTechnicalNoH_ID"
            End With
        Catch ex As Exception
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Get_CM_GoodTechnicalNoH_ID"
            End With
        Finally
            Command = Nothing
            If Connection.State = ConnectionState.Open Then Connection.Close()
        End Try
        Return ReturnValue
    End Function
    ''' <summary>
    ''' This lookup matches the ones above, but it reads the measure unit id and returns -1 when
    ''' there is no value.
    ''' </summary>
    Public Function Get_CM_MeasureUnit_ID(ByVal RowID_ As Long) As Long
        Dim ReturnValue As Long = -1
        Dim Connection As New SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim Command As New SqlCommand
        Try
            Dim SQLSelect As String = ""
            SQLSelect &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SQLSelect &= "SELECT CM_MeasureUnit_ID " & vbCrLf
            SQLSelect &= "FROM PR_RequestForPurchaseD A" & vbCrLf
            SQLSelect &= "WHERE (A.RowID = @RowID)" & vbCrLf
            SQLSelect &= "" & vbCrLf

            Connection.Open()
            Command.Connection = Connection
            Command.CommandTimeout = 2000
            Command.CommandType = CommandType.Text
            Command.CommandText = SQLSelect
            Command.Parameters.AddWithValue("@RowID", RowID_)

            ReturnValue = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(Command.ExecuteScalar, -1)
        Catch ex As SqlException
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_CM_MeasureUnit_ID"
            End With
        Catch ex As Exception
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Get_CM_MeasureUnit_ID"
            End With
        Finally
            Command = Nothing
            If Connection.State = ConnectionState.Open Then Connection.Close()
        End Try
        Return ReturnValue
    End Function
    ''' <summary>
    ''' Counts every row under a header. Component rows are included because they carry the same
    ''' header id. For example, one user line with 3 components counts as 4.
    ''' </summary>
    Public Function Get_Count_RowID(ByVal PR_RequestForPurchaseH_ID_ As Long) As Long
        Dim ReturnValue As Long = -1
        Dim Connection As New SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim Command As New SqlCommand
        Try
            Dim SQLSelect As String = ""
            SQLSelect &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SQLSelect &= "SELECT COUNT(A.RowID) " & vbCrLf
            SQLSelect &= "FROM PR_RequestForPurchaseD A" & vbCrLf
            SQLSelect &= "WHERE (A.PR_RequestForPurchaseH_ID = @PR_RequestForPurchaseH_ID)" & vbCrLf
            SQLSelect &= "" & vbCrLf

            ' No CommandTimeout is set here, so the SqlClient default of 30 seconds applies
            ' instead of the 2000 used elsewhere.
            Connection.Open()
            Command.Connection = Connection
            Command.CommandType = CommandType.Text
            Command.CommandText = SQLSelect
            Command.Parameters.AddWithValue("@PR_RequestForPurchaseH_ID", PR_RequestForPurchaseH_ID_)

            ReturnValue = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(Command.ExecuteScalar, -1)
        Catch ex As SqlException
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_Count_RowID"
            End With
        Catch ex As Exception
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Get_Count_RowID"
            End With
        Finally
            Command = Nothing
            If Connection.State = ConnectionState.Open Then Connection.Close()
        End Try
        Return ReturnValue
    End Function

    ''' <summary>
    ''' Lists user lines across all headers of the current company for the purchasing review screen,
    ''' joined with header date and number, warehouse, clerk and organization-chart names. Optional
    ''' filters are added only when their argument selects them. Where_ is appended last, as in
    ''' Select_All.
    ''' </summary>
    Public Function Select_For_Accept(ByVal WH_Warehouse_ID_ As Long _
                            , ByVal HO_OrganizationChart_ID_ As Long _
                            , ByVal FDate_FieldName_ As String _
                            , ByVal FDate_1_ As String _
                            , ByVal FDate_2_ As String _
                            , ByVal DocNo_1_ As Long _
                            , ByVal DocNo_2_ As Long _
                            , ByVal SearchDocs_ As ERP_Common.Enums.SearchDocs _
                            , ByVal PR_Fix_PurchaseType_ID_ As Integer _
                            , ByVal cboQuantityAccepted_Index_ As Integer _
                            , ByVal cboNotAccepted_Index_ As Integer _
                            , ByVal Where_ As String _
                            ) As DataTable
        Dim Table As New DataTable
        Dim DataAdapter As New SqlClient.SqlDataAdapter
        Dim DataSet As New DataSet
        Dim Connection As New SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim Command As New SqlCommand

        Try

            Dim SQLCommand_Code As String = ""
            SQLCommand_Code &= "DECLARE @CM_CodingSystems_ID AS INT" & vbCrLf _
                            & "SELECT @CM_CodingSystems_ID = CS.RowID" & vbCrLf _
                            & "FROM CM_CodingSystems CS" & vbCrLf _
                            & "WHERE (CS.IsDefault = 1)" & vbCrLf _
                            & "AND (CS.GN_Company_ID = @GN_Company_ID)" & vbCrLf _
                            & "" & vbCrLf

            Dim SQLCommand_Select As String = ""
            SQLCommand_Select &= "SELECT A.*" & vbCrLf _
                            & ",GC.Barcode" & vbCrLf _
                            & ",G.RowName AS CM_Good_ID_N" & vbCrLf _
                            & ",GTNH.TechnicalNo" & vbCrLf _
                            & ",MU.RowName AS CM_MeasureUnit_ID_N" & vbCrLf _
                            & ",RFPH.FDate AS RFPH_FDate" & vbCrLf _
                            & ",RFPH.DocNo AS RFPH_DocNo" & vbCrLf _
                            & ",W.RowName AS WH_Warehouse_ID_N" & vbCrLf _
                            & ",P.RowName AS WH_StockClerk_ID_N" & vbCrLf _
                            & ",OC.FullRowCode AS HO_OrganizationChart_ID_C" & vbCrLf _
                            & ",OC.FullRowName AS HO_OrganizationChart_ID_N" & vbCrLf _
                            & "FROM PR_RequestForPurchaseD A" & vbCrLf _
                            & "LEFT JOIN CM_Good G ON A.CM_Good_ID = G.RowID" & vbCrLf _
                            & "LEFT JOIN CM_GoodCodes GC ON A.CM_Good_ID = GC.CM_Good_ID AND GC.CM_CodingSystems_ID = @CM_CodingSystems_ID" & vbCrLf _
                            & "LEFT JOIN CM_GoodTechnicalNoH GTNH ON A.CM_GoodTechnicalNoH_ID = GTNH.RowID" & vbCrLf _
                            & "LEFT JOIN CM_MeasureUnit MU ON A.CM_MeasureUnit_ID = MU.RowID" & vbCrLf _
                            & "LEFT JOIN PR_RequestForPurchaseH RFPH ON A.PR_RequestForPurchaseH_ID = RFPH.RowID" & vbCrLf _
                            & "LEFT JOIN WH_Warehouse W ON RFPH.WH_Warehouse_ID = W.RowID" & vbCrLf _
                            & "LEFT JOIN WH_StockClerk SC ON RFPH.WH_StockClerk_ID = SC.RowID" & vbCrLf _
                            & "LEFT JOIN GN_Person P ON SC.GN_Person_ID = P.RowID" & vbCrLf _
                            & "LEFT JOIN HO_OrganizationChart OC ON RFPH.HO_OrganizationChart_ID = OC.RowID" & vbCrLf _
                            & "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf _
                            & "AND (A.PR_RequestForPurchaseD_ID IS NULL)" & vbCrLf
            ' The combo indexes act as three-way filters. 1 keeps lines with no value, 2 keeps
            ' lines with a value, and any other index adds no condition.
            Select Case cboNotAccepted_Index_
                Case 1
                    SQLCommand_Select &= "AND (A.NotAccepted IS NULL)" & vbCrLf
                Case 2
                    SQLCommand_Select &= "AND (A.NotAccepted IS NOT NULL)" & vbCrLf
            End Select

            Select Case cboQuantityAccepted_Index_
                Case 1
                    SQLCommand_Select &= "AND (A.QuantityAccepted IS NULL)" & vbCrLf
                Case 2
                    SQLCommand_Select &= "AND (A.QuantityAccepted IS NOT NULL)" & vbCrLf
            End Select

            ' -1 means "any". Both parameters are still added further down, and the SQL simply
            ' ignores an unused parameter.
            If HO_OrganizationChart_ID_ <> -1 Then
                SQLCommand_Select &= "AND (RFPH.HO_OrganizationChart_ID = @HO_OrganizationChart_ID)" & vbCrLf
            End If

            If WH_Warehouse_ID_ <> -1 Then
                SQLCommand_Select &= "AND (RFPH.WH_Warehouse_ID = @WH_Warehouse_ID)" & vbCrLf
            End If
            Dim BCM_Fix_PurchaseType As New ERP_DatabaseLayer.Purchase.PR_Fix_PurchaseType
            ' The purchase type selects a TotalPrice band. Its bounds are read from
            ' PR_Fix_PurchaseType and concatenated into the SQL text as literals. For example,
            ' type 2 with bounds 1000 and 5000 adds "AND (A.TotalPrice BETWEEN 1000 AND 5000)".
            ' Any other id adds no price filter.
            Select Case PR_Fix_PurchaseType_ID_
                Case 1
                    SQLCommand_Select &= "AND (A.TotalPrice < " & BCM_Fix_PurchaseType.Get_ToTot(PR_Fix_PurchaseType_ID_) & ")" & vbCrLf
                Case 2
                    SQLCommand_Select &= "AND (A.TotalPrice BETWEEN " & BCM_Fix_PurchaseType.Get_FromTot(PR_Fix_PurchaseType_ID_) _
                                                                & " AND " & BCM_Fix_PurchaseType.Get_ToTot(PR_Fix_PurchaseType_ID_) & ")" & vbCrLf
                Case 3
                    SQLCommand_Select &= "AND (A.TotalPrice > " & BCM_Fix_PurchaseType.Get_FromTot(PR_Fix_PurchaseType_ID_) & ")" & vbCrLf
            End Select

            Select Case SearchDocs_
                Case ERP_Common.Enums.SearchDocs.Between_Date
                    ' FDate_FieldName_ is compared without regard to case. "FDate" filters on the
                    ' header date and "FDateNeed" on the line's need date. Any other name adds no
                    ' date condition even in Between_Date mode.
                    If FDate_FieldName_.ToUpper = "FDate".ToUpper Then
                        SQLCommand_Select &= "AND (RFPH.FDate BETWEEN @FDate_1 AND @FDate_2 )" & vbCrLf
                    ElseIf FDate_FieldName_.ToUpper = FDateNeed.ToUpper Then
                        SQLCommand_Select &= "AND (A.FDateNeed BETWEEN @FDate_1 AND @FDate_2 )" & vbCrLf
                    End If
                Case ERP_Common.Enums.SearchDocs.Between_DocNo
                    SQLCommand_Select &= "AND (RFPH.DocNo BETWEEN @DocNo_1 AND @DocNo_2 )" & vbCrLf
                ' All adds no document filter. The date and number parameters are still bound and
                ' go unused.
                Case ERP_Common.Enums.SearchDocs.All
            End Select
            SQLCommand_Select &= "" & vbCrLf

            Dim SQLSelect As String = ""
            SQLSelect &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SQLSelect &= SQLCommand_Code & vbCrLf
            SQLSelect &= "SELECT * FROM " & vbCrLf
            SQLSelect &= "(" & SQLCommand_Select & ")Q" & vbCrLf
            SQLSelect &= "WHERE (1=1) " & vbCrLf
            SQLSelect &= Where_ & vbCrLf
            SQLSelect &= "" & vbCrLf

            Connection.Open()
            Command.Connection = Connection
            Command.CommandTimeout = 2000

            Command.CommandType = CommandType.Text
            Command.CommandText = SQLSelect

            With Command
                .Parameters.AddWithValue("@GN_Company_ID", ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@HO_OrganizationChart_ID", HO_OrganizationChart_ID_)
                .Parameters.AddWithValue("@WH_Warehouse_ID", WH_Warehouse_ID_)
                .Parameters.AddWithValue("@FDate_1", FDate_1_)
                .Parameters.AddWithValue("@FDate_2", FDate_2_)
                .Parameters.AddWithValue("@DocNo_1", DocNo_1_)
                .Parameters.AddWithValue("@DocNo_2", DocNo_2_)

            End With

            DataAdapter.SelectCommand = Command
            DataAdapter.Fill(DataSet)
            Table = DataSet.Tables(0)
        Catch ex As SqlException
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_For_Response"
            End With
        Catch ex As Exception
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_For_Response"
            End With
        Finally
            Command.Dispose()
            DataAdapter.Dispose()
            If Connection.State = ConnectionState.Open Then Connection.Close()
        End Try
        Return Table
    End Function
    ''' <summary>
    ''' Lists accepted user lines of the company that no purchase-order link in PR_POD_PR_RFPD
    ''' refers to yet, that is, lines still waiting for an order. It uses the same optional
    ''' warehouse, organization-chart and date or number filters as Select_For_Accept, without the
    ''' decision and price filters.
    ''' </summary>
    Public Function Select_For_PO(ByVal WH_Warehouse_ID_ As Long _
                            , ByVal HO_OrganizationChart_ID_ As Long _
                            , ByVal FDate_FieldName_ As String _
                            , ByVal FDate_1_ As String _
                            , ByVal FDate_2_ As String _
                            , ByVal DocNo_1_ As Long _
                            , ByVal DocNo_2_ As Long _
                            , ByVal SearchDocs_ As ERP_Common.Enums.SearchDocs _
                            , ByVal Where_ As String _
                            ) As DataTable
        Dim Table As New DataTable
        Dim DataAdapter As New SqlClient.SqlDataAdapter
        Dim DataSet As New DataSet
        Dim Connection As New SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim Command As New SqlCommand

        Try

            Dim SQLCommand_Code As String = ""
            SQLCommand_Code &= "DECLARE @CM_CodingSystems_ID AS INT" & vbCrLf _
                            & "SELECT @CM_CodingSystems_ID = CS.RowID" & vbCrLf _
                            & "FROM CM_CodingSystems CS" & vbCrLf _
                            & "WHERE (CS.IsDefault = 1)" & vbCrLf _
                            & "AND (CS.GN_Company_ID = @GN_Company_ID)" & vbCrLf _
                            & "" & vbCrLf

            Dim SQLCommand_Select As String = ""
            SQLCommand_Select &= "SELECT A.*" & vbCrLf _
                            & ",GC.Barcode" & vbCrLf _
                            & ",G.RowName AS CM_Good_ID_N" & vbCrLf _
                            & ",GTNH.TechnicalNo" & vbCrLf _
                            & ",MU.RowName AS CM_MeasureUnit_ID_N" & vbCrLf _
                            & ",RFPH.FDate AS RFPH_FDate" & vbCrLf _
                            & ",RFPH.DocNo AS RFPH_DocNo" & vbCrLf _
                            & ",W.RowName AS WH_Warehouse_ID_N" & vbCrLf _
                            & ",P.RowName AS WH_StockClerk_ID_N" & vbCrLf _
                            & ",OC.FullRowCode AS HO_OrganizationChart_ID_C" & vbCrLf _
                            & ",OC.FullRowName AS HO_OrganizationChart_ID_N" & vbCrLf _
                            & "FROM PR_RequestForPurchaseD A" & vbCrLf _
                            & "LEFT JOIN PR_POD_PR_RFPD B ON A.RowID = B.PR_RequestForPurchaseD_ID" & vbCrLf _
                            & "LEFT JOIN CM_Good G ON A.CM_Good_ID = G.RowID" & vbCrLf _
                            & "LEFT JOIN CM_GoodCodes GC ON A.CM_Good_ID = GC.CM_Good_ID AND GC.CM_CodingSystems_ID = @CM_CodingSystems_ID" & vbCrLf _
                            & "LEFT JOIN CM_GoodTechnicalNoH GTNH ON A.CM_GoodTechnicalNoH_ID = GTNH.RowID" & vbCrLf _
                            & "LEFT JOIN CM_MeasureUnit MU ON A.CM_MeasureUnit_ID = MU.RowID" & vbCrLf _
                            & "LEFT JOIN PR_RequestForPurchaseH RFPH ON A.PR_RequestForPurchaseH_ID = RFPH.RowID" & vbCrLf _
                            & "LEFT JOIN WH_Warehouse W ON RFPH.WH_Warehouse_ID = W.RowID" & vbCrLf _
                            & "LEFT JOIN WH_StockClerk SC ON RFPH.WH_StockClerk_ID = SC.RowID" & vbCrLf _
                            & "LEFT JOIN GN_Person P ON SC.GN_Person_ID = P.RowID" & vbCrLf _
                            & "LEFT JOIN HO_OrganizationChart OC ON RFPH.HO_OrganizationChart_ID = OC.RowID" & vbCrLf _
                            & "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf _
                            & "AND (A.PR_RequestForPurchaseD_ID IS NULL)" & vbCrLf _
                            & "AND (A.QuantityAccepted IS Not NULL)" & vbCrLf _
                            & "AND (B.RowID IS NULL)" & vbCrLf

            If HO_OrganizationChart_ID_ <> -1 Then
                SQLCommand_Select &= "AND (RFPH.HO_OrganizationChart_ID = @HO_OrganizationChart_ID)" & vbCrLf
            End If

            If WH_Warehouse_ID_ <> -1 Then
                SQLCommand_Select &= "AND (RFPH.WH_Warehouse_ID = @WH_Warehouse_ID)" & vbCrLf
            End If
            Select Case SearchDocs_
                Case ERP_Common.Enums.SearchDocs.Between_Date
                    If FDate_FieldName_.ToUpper = "FDate".ToUpper Then
                        SQLCommand_Select &= "AND (RFPH.FDate BETWEEN @FDate_1 AND @FDate_2 )" & vbCrLf
                    ElseIf FDate_FieldName_.ToUpper = FDateNeed.ToUpper Then
                        SQLCommand_Select &= "AND (A.FDateNeed BETWEEN @FDate_1 AND @FDate_2 )" & vbCrLf
                    End If
                Case ERP_Common.Enums.SearchDocs.Between_DocNo
                    SQLCommand_Select &= "AND (RFPH.DocNo BETWEEN @DocNo_1 AND @DocNo_2 )" & vbCrLf
                Case ERP_Common.Enums.SearchDocs.All
            End Select
            SQLCommand_Select &= "" & vbCrLf

            Dim SQLSelect As String = ""
            SQLSelect &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SQLSelect &= SQLCommand_Code & vbCrLf
            SQLSelect &= "SELECT * FROM " & vbCrLf
            SQLSelect &= "(" & SQLCommand_Select & ")Q" & vbCrLf
            SQLSelect &= "WHERE (1=1) " & vbCrLf
            SQLSelect &= Where_ & vbCrLf
            SQLSelect &= "" & vbCrLf

            Connection.Open()
            Command.Connection = Connection
            Command.CommandTimeout = 2000

            Command.CommandType = CommandType.Text
            Command.CommandText = SQLSelect

            With Command
                .Parameters.AddWithValue("@GN_Company_ID", ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@HO_OrganizationChart_ID", HO_OrganizationChart_ID_)
                .Parameters.AddWithValue("@WH_Warehouse_ID", WH_Warehouse_ID_)
                .Parameters.AddWithValue("@FDate_1", FDate_1_)
                .Parameters.AddWithValue("@FDate_2", FDate_2_)
                .Parameters.AddWithValue("@DocNo_1", DocNo_1_)
                .Parameters.AddWithValue("@DocNo_2", DocNo_2_)

            End With

            DataAdapter.SelectCommand = Command
            DataAdapter.Fill(DataSet)
            Table = DataSet.Tables(0)
        Catch ex As SqlException
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_For_Response"
            End With
        Catch ex As Exception
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_For_Response"
            End With
        Finally
            Command.Dispose()
            DataAdapter.Dispose()
            If Connection.State = ConnectionState.Open Then Connection.Close()
        End Try
        Return Table
    End Function

    ''' <summary>
    ''' Returns True when the count of rows with this RowID that have neither NotAccepted nor
    ''' QuantityAccepted set is zero, meaning the line carries a decision. A RowID that matches no
    ''' row also counts zero and gives True. On a query error the method returns False.
    ''' </summary>
    Public Function IsAcceptedOrCanceled(ByVal RowID_ As Long) As Boolean
        Dim ReturnValue As Boolean = False
        Dim Connection As New SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim Command As New SqlCommand
        Try
            Dim SQLSelect As String = ""
            SQLSelect &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SQLSelect &= "SELECT COUNT(*) " & vbCrLf
            SQLSelect &= "FROM PR_RequestForPurchaseD A" & vbCrLf
            SQLSelect &= "WHERE (A.RowID = @RowID)" & vbCrLf
            SQLSelect &= "AND (A.NotAccepted IS NULL) " & vbCrLf
            SQLSelect &= "AND (A.QuantityAccepted IS NULL) " & vbCrLf
            SQLSelect &= "" & vbCrLf

            Connection.Open()
            Command.Connection = Connection
            Command.CommandTimeout = 2000
            Command.CommandType = CommandType.Text
            Command.CommandText = SQLSelect
            Command.Parameters.AddWithValue("@RowID", RowID_)

            ' The row is undecided only if both columns are NULL. For example, a line with
            ' QuantityAccepted = 5 is not counted, so the count is 0 and the method returns True.
            If CLng(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(Command.ExecuteScalar, 0)) = 0 Then
                ReturnValue = True
            End If
        Catch ex As SqlException
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "IsAcceptedOrCanceled"
            End With
        Catch ex As Exception
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "IsAcceptedOrCanceled"
            End With
        Finally
            Command = Nothing
            If Connection.State = ConnectionState.Open Then Connection.Close()
        End Try
        Return ReturnValue
    End Function


    ''' <summary>
    ''' Allows editing only while the line has no purchasing decision. On refusal it puts a fixed
    ''' message in Err_ and, if IsShowMsg_ is True, shows it through MsgErr before returning False.
    ''' </summary>
    Public Function CanEdit(ByVal RowID_ As Long, ByVal IsShowMsg_ As Boolean) As Boolean
        Dim ReturnValue As Boolean = False

        ' Clears any earlier error first, so MsgErr shows only the message set below and not one
        ' left over from a previous call.
        ERP_Common.PublicVariables.Err_.ClearErr()
        If IsAcceptedOrCanceled(RowID_) = True Then
            ERP_Common.PublicVariables.Err_.ErrDesc = _
                         "این درخواست توسط واحد تدارکات بررسی شده و مورد تایید یا رد تایید واقع شده است" & vbCrLf _
                         & "امکان ویرایش وجود ندارد"
            GoTo ExitFunction
        End If

        ReturnValue = True
ExitFunction:
        If ReturnValue = False Then
            If IsShowMsg_ = True Then ERP_Common.PublicVariables.Err_.MsgErr()
        End If
        Return ReturnValue
    End Function


    ''' <summary>
    ''' This check matches CanEdit and uses the same IsAcceptedOrCanceled test, but its refusal
    ''' message is the one for deletion.
    ''' </summary>
    Public Function CanDelete(ByVal RowID_ As Long, ByVal IsShowMsg_ As Boolean) As Boolean
        Dim ReturnValue As Boolean = False

        ERP_Common.PublicVariables.Err_.ClearErr()
        If IsAcceptedOrCanceled(RowID_) = True Then
            ERP_Common.PublicVariables.Err_.ErrDesc = _
                         "این درخواست توسط واحد تدارکات بررسی شده و مورد تایید یا رد تایید واقع شده است" & vbCrLf _
                         & "امکان حذف وجود ندارد"
            GoTo ExitFunction
        End If

        ReturnValue = True
ExitFunction:
        If ReturnValue = False Then
            If IsShowMsg_ = True Then ERP_Common.PublicVariables.Err_.MsgErr()
        End If
        Return ReturnValue
    End Function
#End Region
End Class
End Namespace
