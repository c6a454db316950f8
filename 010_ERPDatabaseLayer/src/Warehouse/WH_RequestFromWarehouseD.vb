Imports System.Data.SqlClient
Imports ERP_DatabaseLayer.WelmeviaSQL_Builder
Imports ERP_Common.PublicVariables
Imports WelmeviaLibrary.WelmeviaValidation
Imports ERP_DatabaseLayer.General.Functions
Imports ERP_DatabaseLayer.CommodityManagement
Imports WelmeviaLibrary

Namespace Warehouse
''' <summary>
''' Data access for the WH_RequestFromWarehouseD line table. Write methods run on the caller's
''' Connection and Transaction. Read methods open their own connection from CnString. A line whose
''' good is Complex gets one child row per component, and each child points back to it through
''' WH_RequestFromWarehouseD_ID.
''' </summary>
Public Class WH_RequestFromWarehouseD
    ''' <summary>
    ''' Prefix joined with a method name and stored in Err_.ErrRutine, so a recorded error names the
    ''' routine that set it.
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Warehouse.WH_RequestFromWarehouseD."
    ''' <summary>
    ''' Table name passed to every SQL_Builder call and used in Insert_ to read back the new row's
    ''' RowID.
    ''' </summary>
    Public Const TableName_ As String = "WH_RequestFromWarehouseD"
    ''' <summary>
    ''' Column-name constants that key the Field_ arrays sent to SQL_Builder and the DataRow lookups
    ''' on returned tables; renaming a database column means changing only its constant here.
    ''' </summary>
    Public Const RowID As String = "RowID"
    Public Const GN_Company_ID As String = "GN_Company_ID"
    ''' <summary>
    ''' Foreign key to the header row; every line, parent or component child, carries the same
    ''' header ID.
    ''' </summary>
    Public Const WH_RequestFromWarehouseH_ID As String = "WH_RequestFromWarehouseH_ID"
    ''' <summary>
    ''' Self-reference. It is NULL on a top-level line and holds the parent line's RowID on a
    ''' component child; the select queries tell the two kinds apart by this column.
    ''' </summary>
    Public Const WH_RequestFromWarehouseD_ID As String = "WH_RequestFromWarehouseD_ID"
    Public Const CM_Good_ID As String = "CM_Good_ID"
    Public Const CM_GoodTechnicalNoH_ID As String = "CM_GoodTechnicalNoH_ID"
    Public Const CM_MeasureUnit_ID As String = "CM_MeasureUnit_ID"
    ''' <summary>
    ''' Main measure unit of the good, copied from CM_Good at write time so Quantity_Claculated is
    ''' always expressed in one unit per good.
    ''' </summary>
    Public Const CM_MeasureUnit_ID_Main As String = "CM_MeasureUnit_ID_Main"
    Public Const Quantity As String = "Quantity"
    ''' <summary>
    ''' Quantity converted into the main unit; computed in Insert_2 and Update_2, never taken from
    ''' the caller.
    ''' </summary>
    Public Const Quantity_Claculated As String = "Quantity_Claculated"
    ''' <summary>
    ''' Set to True by Update_NotAccepted and back to NULL by Update_NotAccepted_Cancel;
    ''' Select_For_Response only lists rows where it is NULL.
    ''' </summary>
    Public Const NotAccepted As String = "NotAccepted"
    Public Const NotAcceptedReason As String = "NotAcceptedReason"
    Public Const RowDesc As String = "RowDesc"
    ''' <summary>
    ''' Per-row key written at insert time, so the new row's RowID can be found again without the
    ''' INSERT returning it.
    ''' </summary>
    Public Const UniqueIdentifierValue As String = "UniqueIdentifierValue"

    ''' <summary>
    ''' Transaction used by every write command; it has to belong to Connection, or ExecuteNonQuery
    ''' rejects the command.
    ''' </summary>
    Public Property Transaction() As SqlClient.SqlTransaction
        Set(ByVal Value As SqlClient.SqlTransaction)
            Transaction_ = Value
        End Set
        Get
            Return Transaction_
        End Get
    End Property
    Private Transaction_ As SqlClient.SqlTransaction

    ''' <summary>
    ''' Connection for write commands only; the read methods ignore it and open their own.
    ''' </summary>
    Public Property Connection() As SqlClient.SqlConnection
        Set(ByVal Value As SqlClient.SqlConnection)
            Connection_ = Value
        End Set
        Get
            Return Connection_
        End Get
    End Property
    Private Connection_ As SqlClient.SqlConnection

    ''' <summary>
    ''' Binds the instance to an open connection and transaction, the normal setup before calling
    ''' Insert_, Update_, the NotAccepted updates or the Delete methods.
    ''' </summary>
    Public Sub New(ByVal _Transaction As SqlClient.SqlTransaction, ByVal _Connection As SqlClient.SqlConnection)
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub
    ''' <summary>
    ''' Leaves Connection and Transaction as Nothing; such an instance is only ready for the read
    ''' methods until both properties are set.
    ''' </summary>
    Public Sub New()

    End Sub
    ''' <summary>
    ''' Inserts one request line and, for a Complex good, one child line per component. Returns True
    ''' only if every insert succeeded. On failure it returns False with Err_ filled by the failing
    ''' step, and nothing already inserted is undone here, so the caller's transaction must be
    ''' rolled back.
    ''' </summary>
    Public Function Insert_(ByVal WH_RequestFromWarehouseH_ID_ As Long,
                            ByVal CM_Good_ID_ As Long,
                            ByVal CM_GoodTechnicalNoH_ID_ As Object,
                            ByVal CM_MeasureUnit_ID_ As Long,
                            ByVal WH_RequestFromWarehouseD_ID_ As Object,
                            ByVal Quantity_ As Decimal,
                            ByVal RowDesc_ As String,
                            ByVal UniqueIdentifierValue_ As String) As Boolean
        ' Exit Try skips the Insert_ = True assignment, so the function keeps its default value of
        ' False.
        Try
            ' The caller's D_ID is passed through, so a caller can attach this line under another
            ' line or pass -1 for a top-level line.
            If Insert_2(WH_RequestFromWarehouseH_ID_, CM_Good_ID_, CM_GoodTechnicalNoH_ID_, CM_MeasureUnit_ID_, WH_RequestFromWarehouseD_ID_, Quantity_, RowDesc_, UniqueIdentifierValue_) = False Then Exit Try
            ' Insert_2 returns no key, so the parent RowID is recovered through the unique
            ' identifier just written; the component rows below need it as their
            ' WH_RequestFromWarehouseD_ID.
            Dim _WH_RequestFromWarehouseD_ID As Long = Get_RowID_By_UniqueIdentifier(TableName_, UniqueIdentifierValue_)

            Dim _CM_Good As New CM_Good
            ' Only goods of type Complex are expanded into components; any other type produces the
            ' single row inserted above.
            If _CM_Good.Get_CM_Fix_GoodType1_ID(CM_Good_ID_) = _Enum_CM_Fix_GoodType1.Complex Then
                Dim _CM_GoodComponents As New CM_GoodComponents()
                ' The empty string is passed as the extra filter, so every component of the good
                ' is returned.
                Dim _Table As DataTable = _CM_GoodComponents.Select_All(CM_Good_ID_, "")
                ' The loop does nothing on an empty component table, so a Complex good with no
                ' components still yields only the parent row.
                For I = 0 To _Table.Rows.Count - 1
                    Dim _CM_Good_ID_Component As Long = Validating.GetNumericValue(_Table.Rows(I)("CM_Good_ID_Component"), -1)
                    Dim _CM_MeasureUnit_ID As Long = Validating.GetNumericValue(_Table.Rows(I)(CM_MeasureUnit_ID), -1)
                    Dim _ComponentQuantity As Decimal = Validating.GetNumericValue(_Table.Rows(I)("ComponentQuantity"), -1)
                    ' Each child gets a fresh unique identifier so its UniqueIdentifierValue never
                    ' repeats the parent's or another child's.
                    Dim _UniqueIdentifierValue_ As String = Get_UniqueIdentifier.ToString
                    ' Child quantity scales with the parent: a request for 3 of a good whose
                    ' component row says 2.5 gives a child of 3 * 2.5 = 7.5, in the component
                    ' row's measure unit.
                    Dim _Quantity_ As Decimal = Quantity_ * _ComponentQuantity
                    ' -1 for the technical number becomes NULL inside Insert_2. An empty
                    ' description is passed, and the parent's RowID links the child; the first
                    ' failing child stops the loop and leaves the rows already inserted in place.
                    If Insert_2(WH_RequestFromWarehouseH_ID_, _CM_Good_ID_Component, -1, _CM_MeasureUnit_ID, _WH_RequestFromWarehouseD_ID, _Quantity_, "", _UniqueIdentifierValue_) = False Then Exit Try
                Next
            End If


            Insert_ = True
        Catch ex As SqlClient.SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Insert_"
        Catch
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Insert_"
        End Try
    End Function
    ''' <summary>
    ''' Writes exactly one row. It derives the main measure unit and the converted quantity from the
    ''' good, stamps the current company, and executes the INSERT on the caller's connection and
    ''' transaction.
    ''' </summary>
    Private Function Insert_2(ByVal WH_RequestFromWarehouseH_ID_ As Long,
                            ByVal CM_Good_ID_ As Long,
                            ByVal CM_GoodTechnicalNoH_ID_ As Object,
                            ByVal CM_MeasureUnit_ID_ As Long,
                            ByVal WH_RequestFromWarehouseD_ID_ As Object,
                            ByVal Quantity_ As Decimal,
                            ByVal RowDesc_ As String,
                            ByVal UniqueIdentifierValue_ As String) As Boolean
        ' Created here so the Finally block always has a command to dispose, even when building
        ' the command fails.
        Dim Com_ As New SqlClient.SqlCommand
        Try
            ' -1 is the caller's marker for an empty optional reference; it is swapped for DBNull
            ' so the column is stored as NULL rather than as -1.
            If CM_GoodTechnicalNoH_ID_ = -1 Then CM_GoodTechnicalNoH_ID_ = DBNull.Value
            If WH_RequestFromWarehouseD_ID_ = -1 Then WH_RequestFromWarehouseD_ID_ = DBNull.Value

            ' Stays -1 when the good row is not found, which sends the code into the conversion
            ' branch with -1 as the target unit.
            Dim _CM_MeasureUnit_ID_Main As Long = -1
            Dim _Quantity_Claculated As Decimal = 0
            Dim _CM_Good As New CM_Good
            Dim _Table As DataTable = _CM_Good.Select_By_RowID(CM_Good_ID_)
            ' Reads the main unit from the good's own record, not from the caller, so
            ' Quantity_Claculated always uses the unit the good defines.
            If _Table.Rows.Count > 0 Then _CM_MeasureUnit_ID_Main = Validating.GetNumericValue(_Table.Rows(0)(CM_MeasureUnit_ID_Main), -1)
            ' Same unit as the main one: the quantity is stored unchanged in both quantity
            ' columns.
            If CM_MeasureUnit_ID_ = _CM_MeasureUnit_ID_Main Then
                _CM_MeasureUnit_ID_Main = CM_MeasureUnit_ID_
                _Quantity_Claculated = Quantity_
            Else
                Dim _CM_MeasureConvert As New CM_MeasureConvert
                Dim _ConvertValue As Decimal = _CM_MeasureConvert.Get_ConvertValue(CM_MeasureUnit_ID_, _CM_MeasureUnit_ID_Main)
                ' Otherwise the quantity is scaled by the conversion factor from the requested
                ' unit to the main unit; 2 boxes with a factor of 12 give a Quantity_Claculated of
                ' 24.
                _Quantity_Claculated = Quantity_ * _ConvertValue
            End If

            ' Company comes from CurrentCompanyInfo_, not from a parameter, so rows are always
            ' written for the current company.
            Dim _GN_Company_ID As Integer = CurrentCompanyInfo_.RowID
            ' Field_ and Value_ are paired by position, so any column added or removed here needs
            ' the matching change at the same index in Value_.
            Dim Field_() As Object = {	GN_Company_ID,
                                        WH_RequestFromWarehouseH_ID,
                                        CM_Good_ID,
                                        CM_MeasureUnit_ID,
                                        Quantity,
                                        CM_MeasureUnit_ID_Main,
                                        Quantity_Claculated,
                                        CM_GoodTechnicalNoH_ID,
                                        WH_RequestFromWarehouseD_ID,
                                        RowDesc,
                                        UniqueIdentifierValue
                                    }
            Dim Value_() As Object = {	_GN_Company_ID,
                                        WH_RequestFromWarehouseH_ID_,
                                        CM_Good_ID_,
                                        CM_MeasureUnit_ID_,
                                        Quantity_,
                                        _CM_MeasureUnit_ID_Main,
                                        _Quantity_Claculated,
                                        CM_GoodTechnicalNoH_ID_,
                                        WH_RequestFromWarehouseD_ID_,
                                        RowDesc_,
                                        UniqueIdentifierValue_
                                    }
            ' SQL_Builder turns the paired arrays into an INSERT command for this table.
            Com_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Insert_Command(TableName_, Field_, Value_)
            ' Runs on the caller's connection and transaction, so the row becomes permanent only
            ' when that transaction is committed.
            Com_.Connection = Connection_
            Com_.Transaction = Transaction_
            Com_.CommandTimeout = 300
            Com_.ExecuteNonQuery()

            ' Reached only after ExecuteNonQuery succeeds; any exception leaves the result at
            ' False.
            Insert_2 = True
        Catch ex As SqlClient.SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Insert_"
        Catch
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Insert_"
        Finally
            ' Runs on both success and failure, so each call releases the command it built.
            Com_.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Rewrites a line and rebuilds its component children. Existing children are removed first,
    ''' then the line is updated, and if the new good is Complex its components are inserted again
    ''' from the new quantity. A False result can come after earlier steps have already run on
    ''' Transaction_.
    ''' </summary>
    Public Function Update_(ByVal RowID_ As Long,
                            ByVal CM_Good_ID_ As Long,
                            ByVal CM_GoodTechnicalNoH_ID_ As Object,
                            ByVal CM_MeasureUnit_ID_ As Long,
                            ByVal Quantity_ As Decimal,
                            ByVal RowDesc_ As String) As Boolean
        Try
            ' Children are removed before the update, so components of the previous good or
            ' previous quantity never survive next to the new ones.
            If Delete_2(RowID_) = False Then Exit Try
            ' Only the good, unit, quantity, technical number and description change; header,
            ' parent link, company and unique identifier keep their stored values.
            If Update_2(RowID_, CM_Good_ID_, CM_GoodTechnicalNoH_ID_, CM_MeasureUnit_ID_, Quantity_, RowDesc_) = False Then Exit Try

            Dim _CM_Good As New CM_Good
            ' The type of the new good decides whether children are created; a line changed from a
            ' Complex good to another type simply loses its children.
            If _CM_Good.Get_CM_Fix_GoodType1_ID(CM_Good_ID_) = _Enum_CM_Fix_GoodType1.Complex Then
                Dim _WH_RequestFromWarehouseD_ID As Long = RowID_
                Dim _WH_RequestFromWarehouseH_ID As Long = -1

                ' The header ID is read back from the row itself, because the method receives only
                ' the RowID and every child must carry the same header as the parent.
                _WH_RequestFromWarehouseH_ID = Get_WH_RequestFromWarehouseH_ID(RowID_)
                ' -1 means the row or its header ID was not found, and children cannot be linked
                ' without it.
                If _WH_RequestFromWarehouseH_ID = -1 Then Exit Try

                Dim _CM_GoodComponents As New CM_GoodComponents()
                ' Rebuilds children from the new good's component list; the calculation matches
                ' Insert_, with child quantity equal to Quantity_ times ComponentQuantity.
                Dim _Table2 As DataTable = _CM_GoodComponents.Select_All(CM_Good_ID_, "")
                For I = 0 To _Table2.Rows.Count - 1
                    Dim _CM_Good_ID_Component As Long = Validating.GetNumericValue(_Table2.Rows(I)("CM_Good_ID_Component"), -1)
                    Dim _CM_MeasureUnit_ID As Long = Validating.GetNumericValue(_Table2.Rows(I)(CM_MeasureUnit_ID), -1)
                    Dim _ComponentQuantity As Decimal = Validating.GetNumericValue(_Table2.Rows(I)("ComponentQuantity"), -1)
                    Dim _UniqueIdentifierValue_ As String = Get_UniqueIdentifier.ToString
                    Dim _Quantity_ As Decimal = Quantity_ * _ComponentQuantity
                    ' The updated row's own RowID becomes the children's parent link; the children
                    ' get no technical number and an empty description.
                    If Insert_2(_WH_RequestFromWarehouseH_ID, _CM_Good_ID_Component, -1, _CM_MeasureUnit_ID, _WH_RequestFromWarehouseD_ID, _Quantity_, "", _UniqueIdentifierValue_) = False Then Exit Try
                Next
            End If


            Update_ = True
        Catch ex As SqlClient.SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Update_"
        Catch
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Update_"
        End Try
    End Function
    ''' <summary>
    ''' Updates one row by RowID, recomputing the main unit and converted quantity the same way
    ''' Insert_2 does, so both columns stay consistent with the new good and unit.
    ''' </summary>
    Private Function Update_2(ByVal RowID_ As Long,
                            ByVal CM_Good_ID_ As Long,
                            ByVal CM_GoodTechnicalNoH_ID_ As Object,
                            ByVal CM_MeasureUnit_ID_ As Long,
                            ByVal Quantity_ As Decimal,
                            ByVal RowDesc_ As String) As Boolean
        Dim Com_ As New SqlClient.SqlCommand
        Try
            ' Same -1 to NULL rule as Insert_2; the parent link is not among the updated columns,
            ' so it needs no conversion here.
            If CM_GoodTechnicalNoH_ID_ = -1 Then CM_GoodTechnicalNoH_ID_ = DBNull.Value

            Dim _CM_MeasureUnit_ID_Main As Long = -1
            Dim _Quantity_Claculated As Decimal = 0
            Dim _CM_Good As New CM_Good
            Dim _Table As DataTable = _CM_Good.Select_By_RowID(CM_Good_ID_)
            If _Table.Rows.Count > 0 Then _CM_MeasureUnit_ID_Main = Validating.GetNumericValue(_Table.Rows(0)(CM_MeasureUnit_ID_Main), -1)
            If CM_MeasureUnit_ID_ = _CM_MeasureUnit_ID_Main Then
                _CM_MeasureUnit_ID_Main = CM_MeasureUnit_ID_
                _Quantity_Claculated = Quantity_
            Else
                Dim _CM_MeasureConvert As New CM_MeasureConvert
                Dim _ConvertValue As Decimal = _CM_MeasureConvert.Get_ConvertValue(CM_MeasureUnit_ID_, _CM_MeasureUnit_ID_Main)
                _Quantity_Claculated = Quantity_ * _ConvertValue
            End If

            ' Field_ and Value_ are again paired by position; this list leaves the key and link
            ' columns out, so they are never overwritten.
            Dim Field_() As Object = {	CM_Good_ID,
                                        CM_MeasureUnit_ID,
                                        Quantity,
                                        CM_MeasureUnit_ID_Main,
                                        Quantity_Claculated,
                                        CM_GoodTechnicalNoH_ID,
                                        RowDesc
                                    }
            Dim Value_() As Object = {	CM_Good_ID_,
                                        CM_MeasureUnit_ID_,
                                        Quantity_,
                                        _CM_MeasureUnit_ID_Main,
                                        _Quantity_Claculated,
                                        CM_GoodTechnicalNoH_ID_,
                                        RowDesc_
                                    }
            ' The WHERE text uses the @RowID placeholder, which is filled by the parameter added
            ' below, so exactly the row with that RowID is updated.
            Com_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, Field_, Value_, "(RowID = @RowID)")
            Com_.Connection = Connection_
            Com_.Transaction = Transaction_
            Com_.CommandTimeout = 300
            ' The parameter is added after SQL_Builder has built the command, so it is added to
            ' the parameters built for Field_ and Value_.
            Com_.Parameters.AddWithValue("@RowID", RowID_)
            Com_.ExecuteNonQuery()

            Update_2 = True
        Catch ex As SqlClient.SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Update_"
        Catch
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Update_"
        Finally
            Com_.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Marks a line as rejected and stores the reason. That sets NotAccepted, which removes the row
    ''' from Select_For_Response, whose filter is NotAccepted IS NULL.
    ''' </summary>
    Public Function Update_NotAccepted(ByVal RowID_ As Long, ByVal NotAcceptedReason_ As String) As Boolean
        Dim Com_ As SqlClient.SqlCommand = Nothing
        Try
            Dim Field_() As Object = {	NotAccepted,
                                        NotAcceptedReason
                                    }
            ' True is written for NotAccepted; the reason is stored as given, including an empty
            ' string.
            Dim Value_() As Object = {	True,
                                        NotAcceptedReason_
                                    }
            Com_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, Field_, Value_, "(RowID = @RowID)")
            Com_.Connection = Connection_
            Com_.Transaction = Transaction_
            Com_.CommandTimeout = 300
            Com_.Parameters.AddWithValue("@RowID", RowID_)
            Com_.ExecuteNonQuery()

            Update_NotAccepted = True
        Catch ex As SqlClient.SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Update_NotAccepted"
        Catch
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Update_NotAccepted"
        Finally
            If Com_ IsNot Nothing Then Com_.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Reverses Update_NotAccepted: it clears the reason and sets NotAccepted back to NULL, so the
    ''' line again passes the NotAccepted IS NULL filter in Select_For_Response.
    ''' </summary>
    Public Function Update_NotAccepted_Cancel(ByVal RowID_ As Long) As Boolean
        Dim Com_ As SqlClient.SqlCommand = Nothing
        Try
            Dim Field_() As Object = {	NotAccepted,
                                        NotAcceptedReason
                                    }
            ' NULL rather than False is written, because Select_For_Response tests for NULL;
            ' Select_All still reads it as 0 through ISNULL in NotAccepted_Bit.
            Dim Value_() As Object = {	DBNull.Value,
                                        ""
                                    }
            Com_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, Field_, Value_, "(RowID = @RowID)")
            Com_.Connection = Connection_
            Com_.Transaction = Transaction_
            Com_.CommandTimeout = 300
            Com_.Parameters.AddWithValue("@RowID", RowID_)
            Com_.ExecuteNonQuery()

            Update_NotAccepted_Cancel = True
        Catch ex As SqlClient.SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Update_NotAccepted_Cancel"
        Catch
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Update_NotAccepted_Cancel"
        Finally
            If Com_ IsNot Nothing Then Com_.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Deletes a line together with its component children; children go first, and a failure there
    ''' leaves the parent row in place.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Long) As Boolean
        Try
            ' Removes every row whose WH_RequestFromWarehouseD_ID equals this RowID before the row
            ' itself is deleted.
            If Delete_2(RowID_) = False Then Exit Try
            If Delete_3(RowID_) = False Then Exit Try

            Delete_ = True
        Catch ex As SqlClient.SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Delete_"
        Catch
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Delete_"
        End Try
    End Function
    ''' <summary>
    ''' Deletes the direct children of a line. Each child is removed with Delete_3, so rows that
    ''' point at a child are not visited; children written by Insert_2 in this class never have rows
    ''' under them.
    ''' </summary>
    Private Function Delete_2(ByVal WH_RequestFromWarehouseD_ID_ As Long) As Boolean
        Try
            ' Fetches the children through a separate connection under READ UNCOMMITTED. Because
            ' of that setting, children inserted earlier in the caller's still-open transaction
            ' are also returned, and the read does not wait on that transaction's locks.
            Dim _Table As DataTable = Select_All_2(WH_RequestFromWarehouseD_ID_, "")
            For I = 0 To _Table.Rows.Count - 1
                Dim _RowID As Long = Validating.GetNumericValue(_Table.Rows(I)(RowID), -1)
                ' A RowID read as -1 is passed on unchanged; the first failed delete stops the
                ' loop, and the children already deleted stay deleted within the transaction.
                If Delete_3(_RowID) = False Then Exit Try
            Next
            Delete_2 = True
        Catch ex As SqlClient.SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Delete_2"
        Catch
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Delete_2"
        End Try
    End Function
    ''' <summary>
    ''' Deletes the single row whose RowID matches, with no handling of children; Delete_ and
    ''' Delete_2 call it after the children have been dealt with.
    ''' </summary>
    Private Function Delete_3(ByVal RowID_ As Long) As Boolean
        Dim Com_ As New SqlClient.SqlCommand
        Try
            Dim [Field_]() As Object = _
                                    {
                                        RowID
                                    }
            Dim Value_() As Object = _
                                    {  RowID_
                                    }
            ' The one-element arrays give a delete condition on RowID only, built by SQL_Builder.
            Com_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Delete_Command(TableName_, [Field_], Value_)
            Com_.Connection = Connection_
            Com_.Transaction = Transaction_
            Com_.CommandTimeout = 300
            Com_.ExecuteNonQuery()

            Delete_3 = True
        Catch ex As SqlClient.SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Delete_3"
        Catch
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Delete_3"
        Finally
            Com_.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Deletes every top-level line of a header. Select_All returns only rows with a NULL parent
    ''' link, and each one is removed through Delete_, which also takes its children.
    ''' </summary>
    Public Function Delete_4(ByVal WH_RequestFromWarehouseH_ID_ As Long) As Boolean
        Try
            ' The empty filter returns every top-level line of the header; for a header with no
            ' lines the loop is skipped and the result is True.
            Dim _Table As DataTable = Select_All(WH_RequestFromWarehouseH_ID_, "")
            For I = 0 To _Table.Rows.Count - 1
                Dim _RowID As Long = Validating.GetNumericValue(_Table.Rows(I)(RowID), -1)
                ' Stops at the first line that cannot be deleted; earlier lines are already
                ' deleted on the transaction.
                If Delete_(_RowID) = False Then Exit Try
            Next

            Delete_4 = True
        Catch ex As SqlClient.SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Delete_4"
        Catch
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Delete_4"
        End Try
    End Function
    ''' <summary>
    ''' Returns the raw row for one RowID as a table, which is empty when no such row exists. Unlike
    ''' the write methods it uses a fresh connection and no transaction.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable
        Dim _DataSet As New DataSet
        Dim _DataAdapterDbase As New SqlClient.SqlDataAdapter
        ' A new connection per call, opened here and closed in Finally, so this read is
        ' independent of the caller's Connection and Transaction.
        Dim _Connectiion As New SqlClient.SqlConnection(CnString)
        Dim Com_ As New SqlClient.SqlCommand
        Try
            _Connectiion.Open()
            Com_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
            Com_.Connection = _Connectiion
            Com_.CommandTimeout = 2000
            Com_.Parameters.AddWithValue("@RowID", RowID_)
            _DataAdapterDbase.SelectCommand = Com_
            _DataAdapterDbase.Fill(_DataSet)

        Catch ex As SqlClient.SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
            ' Read methods record the error and then rethrow it, unlike the write and scalar
            ' methods, which only return a failure value.
            Throw
        Catch
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
            Throw
        Finally
            Com_.Dispose()
            _DataAdapterDbase.Dispose()
            If _Connectiion.State = ConnectionState.Open Then _Connectiion.Close()
        End Try
        ' Fill always adds one result table for the query, so Tables(0) exists whenever no
        ' exception was thrown.
        Return _DataSet.Tables(0)
    End Function
    ''' <summary>
    ''' Lists the top-level lines of a header with display columns: barcode, good and unit names,
    ''' technical number, number of component children and delivered quantity. Where_ is appended
    ''' after WHERE (1=1), so it must be empty or begin with AND, for example "AND (Sum_Delivered =
    ''' 0)".
    ''' </summary>
    Public Function Select_All(ByVal WH_RequestFromWarehouseH_ID_ As Long, ByVal Where_ As String) As DataTable
        Dim _DataSet As New DataSet
        Dim _DataAdapterDbase As New SqlClient.SqlDataAdapter
        Dim _Connectiion As New SqlClient.SqlConnection(CnString)
        Dim Com_ As New SqlClient.SqlCommand
        Try
            Dim Str_GetLocalVariables As String
            Str_GetLocalVariables = ""
            '---------------------------------------------------------------
            Str_GetLocalVariables += "DECLARE @CM_CodingSystems_ID AS INT" & vbCrLf
            ' Finds the company's default coding system once per query. If none exists the
            ' variable stays NULL, the barcode join below matches nothing, and Barcode comes back
            ' NULL.
            Str_GetLocalVariables += "SELECT @CM_CodingSystems_ID = CS.RowID" & vbCrLf
            Str_GetLocalVariables += "FROM CM_CodingSystems CS" & vbCrLf
            Str_GetLocalVariables += "WHERE (CS.IsDefault = 1)" & vbCrLf
            Str_GetLocalVariables += "AND (CS.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            Str_GetLocalVariables += vbCrLf
            '---------------------------------------------------------------
            Dim Str_Select As String
            Str_Select = ""
            Str_Select += "SELECT A.*" & vbCrLf
            ' Treats both NULL and 0 as not rejected, so callers get a plain 0 or 1 without having
            ' to handle NULL themselves.
            Str_Select += ",ISNULL(A.NotAccepted,0) AS NotAccepted_Bit" & vbCrLf
            Str_Select += ",GC.Barcode" & vbCrLf
            Str_Select += ",G.RowName AS CM_Good_ID_N" & vbCrLf
            Str_Select += ",MU.RowName AS CM_MeasureUnit_ID_N" & vbCrLf
            Str_Select += ",GTNH.TechnicalNo" & vbCrLf
            ' Counts the rows whose parent link is this line, which is the number of component
            ' children; it is 0 for a good that was not expanded.
            Str_Select += ",(SELECT COUNT(*) FROM WH_RequestFromWarehouseD DD WHERE (DD.WH_RequestFromWarehouseD_ID = A.RowID)) AS Count_DocD" & vbCrLf
            ' Total quantity already issued against this line in WH_OutputDocD; ISNULL makes it 0
            ' when nothing has been issued.
            Str_Select += ",(SELECT ISNULL(SUM(OPDD.Quantity),0) FROM WH_OutputDocD OPDD WHERE (OPDD.WH_RequestFromWarehouseD_ID = A.RowID)) AS Sum_Delivered" & vbCrLf
            Str_Select += "FROM WH_RequestFromWarehouseD A " & vbCrLf
            Str_Select += "LEFT JOIN CM_Good G ON A.CM_Good_ID = G.RowID" & vbCrLf
            ' The coding system is part of the join condition, not the WHERE clause, so goods
            ' without a code in that system still appear, with a NULL barcode.
            Str_Select += "LEFT JOIN CM_GoodCodes GC ON A.CM_Good_ID = GC.CM_Good_ID AND GC.CM_CodingSystems_ID = @CM_CodingSystems_ID" & vbCrLf
            Str_Select += "LEFT JOIN CM_MeasureUnit MU ON A.CM_MeasureUnit_ID = MU.RowID" & vbCrLf
            Str_Select += "LEFT JOIN CM_GoodTechnicalNoH GTNH ON A.CM_GoodTechnicalNoH_ID = GTNH.RowID" & vbCrLf
            Str_Select += "WHERE (A.WH_RequestFromWarehouseH_ID = @WH_RequestFromWarehouseH_ID)" & vbCrLf
            ' Keeps component children out of the list; they are read through Select_All_2.
            Str_Select += "AND (A.WH_RequestFromWarehouseD_ID IS NULL)" & vbCrLf
            Str_Select += vbCrLf

            Dim _Str_Select As String
            _Str_Select = ""
            ' Dirty reads let this query see rows written inside a caller's open transaction and
            ' keep it from waiting on that transaction's locks.
            _Str_Select += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            _Str_Select += Str_GetLocalVariables & vbCrLf
            _Str_Select += "SELECT * FROM " & vbCrLf
            ' The inner query is wrapped as derived table Q, so Where_ can filter on computed
            ' aliases such as Sum_Delivered or CM_Good_ID_N.
            _Str_Select += "(" & Str_Select & ")Q" & vbCrLf
            _Str_Select += "WHERE (1=1) " & vbCrLf
            _Str_Select += Where_ & vbCrLf
            _Str_Select += vbCrLf

            _Connectiion.Open()
            Com_.Connection = _Connectiion
            Com_.CommandTimeout = 2000
            Com_.CommandType = CommandType.Text
            Com_.CommandText = _Str_Select
            With Com_
                .Parameters.AddWithValue("@WH_RequestFromWarehouseH_ID", WH_RequestFromWarehouseH_ID_)
                ' @GN_Company_ID is used only to pick the default coding system; the line rows
                ' themselves are filtered by header ID only.
                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
            End With
            _DataAdapterDbase.SelectCommand = Com_
            _DataAdapterDbase.Fill(_DataSet)

        Catch ex As SqlClient.SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Select_All"
            Throw
        Catch
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Select_All"
            Throw
        Finally
            Com_.Dispose()
            _DataAdapterDbase.Dispose()
            If _Connectiion.State = ConnectionState.Open Then _Connectiion.Close()
        End Try
        ' Callers read columns by name, so renaming an alias in the query above changes what they
        ' must look up.
        Return _DataSet.Tables(0)
    End Function
    ''' <summary>
    ''' Lists the component children of one line with the same display columns as Select_All except
    ''' NotAccepted_Bit and Sum_Delivered. Delete_2 uses it to find the rows to delete.
    ''' </summary>
    Public Function Select_All_2(ByVal WH_RequestFromWarehouseD_ID_ As Long, ByVal Where_ As String) As DataTable
        Dim _DataSet As New DataSet
        Dim _DataAdapterDbase As New SqlClient.SqlDataAdapter
        Dim _Connectiion As New SqlClient.SqlConnection(CnString)
        Dim Com_ As New SqlClient.SqlCommand
        Try
            Dim Str_GetLocalVariables As String
            Str_GetLocalVariables = ""
            '---------------------------------------------------------------
            Str_GetLocalVariables += "DECLARE @CM_CodingSystems_ID AS INT" & vbCrLf
            Str_GetLocalVariables += "SELECT @CM_CodingSystems_ID = CS.RowID" & vbCrLf
            Str_GetLocalVariables += "FROM CM_CodingSystems CS" & vbCrLf
            Str_GetLocalVariables += "WHERE (CS.IsDefault = 1)" & vbCrLf
            Str_GetLocalVariables += "AND (CS.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            Str_GetLocalVariables += vbCrLf
            '---------------------------------------------------------------
            Dim Str_Select As String
            Str_Select = ""
            Str_Select += "SELECT A.*" & vbCrLf
            Str_Select += ",GC.Barcode" & vbCrLf
            Str_Select += ",G.RowName AS CM_Good_ID_N" & vbCrLf
            Str_Select += ",MU.RowName AS CM_MeasureUnit_ID_N" & vbCrLf
            Str_Select += ",GTNH.TechnicalNo" & vbCrLf
            Str_Select += ",(SELECT COUNT(*) FROM WH_RequestFromWarehouseD DD WHERE (DD.WH_RequestFromWarehouseD_ID = A.RowID)) AS Count_DocD" & vbCrLf
            Str_Select += "FROM WH_RequestFromWarehouseD A " & vbCrLf
            Str_Select += "LEFT JOIN CM_Good G ON A.CM_Good_ID = G.RowID" & vbCrLf
            Str_Select += "LEFT JOIN CM_GoodCodes GC ON A.CM_Good_ID = GC.CM_Good_ID AND GC.CM_CodingSystems_ID = @CM_CodingSystems_ID" & vbCrLf
            Str_Select += "LEFT JOIN CM_MeasureUnit MU ON A.CM_MeasureUnit_ID = MU.RowID" & vbCrLf
            Str_Select += "LEFT JOIN CM_GoodTechnicalNoH GTNH ON A.CM_GoodTechnicalNoH_ID = GTNH.RowID" & vbCrLf
            ' Filters on the parent link instead of the header, so only the children of the given
            ' line are returned.
            Str_Select += "WHERE (A.WH_RequestFromWarehouseD_ID = @WH_RequestFromWarehouseD_ID)" & vbCrLf
            Str_Select += vbCrLf

            Dim _Str_Select As String
            _Str_Select = ""
            _Str_Select += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            _Str_Select += Str_GetLocalVariables & vbCrLf
            _Str_Select += "SELECT * FROM " & vbCrLf
            _Str_Select += "(" & Str_Select & ")Q" & vbCrLf
            _Str_Select += "WHERE (1=1) " & vbCrLf
            _Str_Select += Where_ & vbCrLf
            _Str_Select += vbCrLf

            _Connectiion.Open()
            Com_.Connection = _Connectiion
            Com_.CommandTimeout = 2000
            Com_.CommandType = CommandType.Text
            Com_.CommandText = _Str_Select
            With Com_
                .Parameters.AddWithValue("@WH_RequestFromWarehouseD_ID", WH_RequestFromWarehouseD_ID_)
                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
            End With
            _DataAdapterDbase.SelectCommand = Com_
            _DataAdapterDbase.Fill(_DataSet)

        Catch ex As SqlClient.SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Select_All_2"
            Throw
        Catch
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Select_All_2"
            Throw
        Finally
            Com_.Dispose()
            _DataAdapterDbase.Dispose()
            If _Connectiion.State = ConnectionState.Open Then _Connectiion.Close()
        End Try
        Return _DataSet.Tables(0)
    End Function
    ''' <summary>
    ''' Returns the header ID of a line, or -1 when the row is missing or the query fails. Update_
    ''' uses it to link rebuilt children to the right header.
    ''' </summary>
    Public Function Get_WH_RequestFromWarehouseH_ID(ByVal RowID_ As Long) As Long
        ' The -1 set first is what the caller receives if an exception is thrown before the
        ' assignment below.
        Get_WH_RequestFromWarehouseH_ID = -1
        Dim _Connectiion As New SqlClient.SqlConnection(CnString)
        Dim Com_ As New SqlClient.SqlCommand
        Try
            Dim Str_Select As String
            Str_Select = ""
            ' Runs on its own connection, and dirty reads keep it from waiting on rows locked by
            ' the caller's transaction.
            Str_Select += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Str_Select += "SELECT WH_RequestFromWarehouseH_ID " & vbCrLf
            Str_Select += "FROM WH_RequestFromWarehouseD A" & vbCrLf
            Str_Select += "WHERE (A.RowID = @RowID)" & vbCrLf
            Str_Select += vbCrLf

            _Connectiion.Open()
            Com_.Connection = _Connectiion
            Com_.CommandTimeout = 2000
            Com_.CommandType = CommandType.Text
            Com_.CommandText = Str_Select
            Com_.Parameters.AddWithValue("@RowID", RowID_)
            ' -1 is also passed as GetNumericValue's second argument, the same value the caller
            ' gets when no row matches.
            Get_WH_RequestFromWarehouseH_ID = Validating.GetNumericValue(Com_.ExecuteScalar, -1)


        Catch ex As SqlClient.SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Get_WH_RequestFromWarehouseH_ID"
        Catch
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Get_WH_RequestFromWarehouseH_ID"
        Finally
            ' Errors are recorded in Err_ and not rethrown, so -1 is the only failure signal the
            ' caller sees.
            Com_ = Nothing
            If _Connectiion.State = ConnectionState.Open Then _Connectiion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Returns the stored main-unit quantity of a line, starting from 0, which is also what a
    ''' failure leaves.
    ''' </summary>
    Public Function Get_Quantity_Claculated(ByVal RowID_ As Long) As Decimal
        Get_Quantity_Claculated = 0
        Dim _Connectiion As New SqlClient.SqlConnection(CnString)
        Dim Com_ As New SqlClient.SqlCommand
        Try
            Dim Str_Select As String
            Str_Select = ""
            Str_Select += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Str_Select += "SELECT Quantity_Claculated " & vbCrLf
            Str_Select += "FROM WH_RequestFromWarehouseD A" & vbCrLf
            Str_Select += "WHERE (A.RowID = @RowID)" & vbCrLf
            Str_Select += vbCrLf
            _Connectiion.Open()
            Com_.Connection = _Connectiion
            Com_.CommandTimeout = 2000
            Com_.CommandType = CommandType.Text
            Com_.CommandText = Str_Select
            Com_.Parameters.AddWithValue("@RowID", RowID_)
            ' 0 is both the starting value and the second argument to GetNumericValue; a stored
            ' quantity of 0 looks the same as a missing row.
            Get_Quantity_Claculated = Validating.GetNumericValue(Com_.ExecuteScalar, 0)
        Catch ex As SqlClient.SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Get_Quantity_Claculated"
        Catch
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Get_Quantity_Claculated"
        Finally
            Com_ = Nothing
            If _Connectiion.State = ConnectionState.Open Then _Connectiion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Returns the good of a line, or -1 when the row is missing or the query fails.
    ''' </summary>
    Public Function Get_CM_Good_ID(ByVal RowID_ As Long) As Long
        Get_CM_Good_ID = -1
        Dim _Connectiion As New SqlClient.SqlConnection(CnString)
        Dim Com_ As New SqlClient.SqlCommand
        Try
            Dim Str_Select As String
            Str_Select = ""
            Str_Select += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Str_Select += "SELECT CM_Good_ID " & vbCrLf
            Str_Select += "FROM WH_RequestFromWarehouseD A" & vbCrLf
            Str_Select += "WHERE (A.RowID = @RowID)" & vbCrLf
            Str_Select += vbCrLf
            _Connectiion.Open()
            Com_.Connection = _Connectiion
            Com_.CommandTimeout = 2000
            Com_.CommandType = CommandType.Text
            Com_.CommandText = Str_Select
            Com_.Parameters.AddWithValue("@RowID", RowID_)
            Get_CM_Good_ID = Validating.GetNumericValue(Com_.ExecuteScalar, -1)
        Catch ex As SqlClient.SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Get_CM_Good_ID"
        Catch
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Get_CM_Good_ID"
        Finally
            Com_ = Nothing
            If _Connectiion.State = ConnectionState.Open Then _Connectiion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Counts all lines of a header, component children included, since there is no filter on the
    ''' parent link; -1 means the query failed.
    ''' </summary>
    Public Function Get_Count_RowID(ByVal WH_RequestFromWarehouseH_ID_ As Long) As Long
        ' A successful count is never negative, so -1 can only come from an exception before the
        ' assignment.
        Get_Count_RowID = -1
        Dim _Connectiion As New SqlClient.SqlConnection(CnString)
        Dim Com_ As New SqlClient.SqlCommand
        Try
            Dim Str_Select As String
            Str_Select = ""
            Str_Select += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Str_Select += "SELECT COUNT(A.RowID) " & vbCrLf
            Str_Select += "FROM WH_RequestFromWarehouseD A" & vbCrLf
            Str_Select += "WHERE (A.WH_RequestFromWarehouseH_ID = @WH_RequestFromWarehouseH_ID)" & vbCrLf
            Str_Select += vbCrLf
            _Connectiion.Open()
            Com_.Connection = _Connectiion
            Com_.CommandType = CommandType.Text
            Com_.CommandText = Str_Select
            Com_.Parameters.AddWithValue("@WH_RequestFromWarehouseH_ID", WH_RequestFromWarehouseH_ID_)
            Get_Count_RowID = Validating.GetNumericValue(Com_.ExecuteScalar, -1)
        Catch ex As SqlClient.SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Get_Count_RowID"
        Catch
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Get_Count_RowID"
        Finally
            Com_ = Nothing
            If _Connectiion.State = ConnectionState.Open Then _Connectiion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Lists the open lines for one warehouse and organization-chart unit in the current company. A
    ''' line is open when it is top-level, not rejected and not fully delivered. Header number, date
    ''' and requester are included, and Where_ follows the same AND-prefixed rule as Select_All.
    ''' </summary>
    Public Function Select_For_Response(ByVal WH_Warehouse_ID_ As Long, ByVal HO_OrganizationChart_ID_ As Long, ByVal Where_ As String) As DataTable
        Dim _DataSet As New DataSet
        Dim _DataAdapterDbase As New SqlClient.SqlDataAdapter
        Dim _Connectiion As New SqlClient.SqlConnection(CnString)
        Dim Com_ As New SqlClient.SqlCommand
        Try
            Dim Str_GetLocalVariables As String
            Str_GetLocalVariables = ""
            '---------------------------------------------------------------
            Str_GetLocalVariables += "DECLARE @CM_CodingSystems_ID AS INT" & vbCrLf
            Str_GetLocalVariables += "SELECT @CM_CodingSystems_ID = CS.RowID" & vbCrLf
            Str_GetLocalVariables += "FROM CM_CodingSystems CS" & vbCrLf
            Str_GetLocalVariables += "WHERE (CS.IsDefault = 1)" & vbCrLf
            Str_GetLocalVariables += "AND (CS.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            Str_GetLocalVariables += vbCrLf
            '---------------------------------------------------------------
            Dim Str_Select As String
            Str_Select = ""
            Str_Select += "SELECT A.*" & vbCrLf
            Str_Select += ",RFWH.DocNo" & vbCrLf
            Str_Select += ",RFWH.FDate" & vbCrLf
            Str_Select += ",PFPT.RowCode AS GN_Person_GN_Fix_PersonType_ID_C" & vbCrLf
            Str_Select += ",P.RowName AS GN_Person_ID_N" & vbCrLf
            Str_Select += ",GC.Barcode" & vbCrLf
            Str_Select += ",G.RowName AS CM_Good_ID_N" & vbCrLf
            Str_Select += ",MU.RowName AS CM_MeasureUnit_ID_N" & vbCrLf
            Str_Select += ",(SELECT ISNULL(SUM(OPDD.Quantity),0) FROM WH_OutputDocD OPDD WHERE (OPDD.WH_RequestFromWarehouseD_ID = A.RowID)) AS Sum_Delivered" & vbCrLf
            ' Outstanding quantity is Quantity minus the delivered total. A line for 10 with 4
            ' delivered shows 6.
            Str_Select += ",(A.Quantity - (SELECT ISNULL(SUM(OPDD.Quantity),0) FROM WH_OutputDocD OPDD WHERE (OPDD.WH_RequestFromWarehouseD_ID = A.RowID))) AS Sum_NotDelivered" & vbCrLf
            Str_Select += "FROM WH_RequestFromWarehouseD A" & vbCrLf
            ' The inner join drops any line whose header row is missing, and the warehouse and
            ' organization-chart filters are applied to the header.
            Str_Select += "INNER JOIN WH_RequestFromWarehouseH RFWH ON A.WH_RequestFromWarehouseH_ID =RFWH.RowID" & vbCrLf
            Str_Select += "LEFT JOIN GN_Person_GN_Fix_PersonType PFPT ON RFWH.GN_Person_GN_Fix_PersonType_ID = PFPT.RowID" & vbCrLf
            Str_Select += "LEFT JOIN GN_Person P ON PFPT.GN_Person_ID = P.RowID" & vbCrLf
            Str_Select += "LEFT JOIN CM_Good G ON A.CM_Good_ID = G.RowID" & vbCrLf
            Str_Select += "LEFT JOIN CM_GoodCodes GC ON A.CM_Good_ID = GC.CM_Good_ID AND GC.CM_CodingSystems_ID = @CM_CodingSystems_ID" & vbCrLf
            Str_Select += "LEFT JOIN CM_MeasureUnit MU ON A.CM_MeasureUnit_ID = MU.RowID" & vbCrLf
            Str_Select += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            Str_Select += "AND (RFWH.HO_OrganizationChart_ID = @HO_OrganizationChart_ID)" & vbCrLf
            Str_Select += "AND (RFWH.WH_Warehouse_ID = @WH_Warehouse_ID)" & vbCrLf
            ' Only top-level lines whose NotAccepted is still NULL qualify; component children and
            ' rejected lines are never offered for a response.
            Str_Select += "AND (A.WH_RequestFromWarehouseD_ID IS NULL)" & vbCrLf
            Str_Select += "AND (A.NotAccepted IS NULL)" & vbCrLf
            ' Strictly greater: a line for 10 with 10 delivered is excluded, while one with 9
            ' delivered stays with 1 outstanding.
            Str_Select += "AND (A.Quantity > (SELECT ISNULL(SUM(OPDD.Quantity),0) FROM WH_OutputDocD OPDD WHERE (OPDD.WH_RequestFromWarehouseD_ID = A.RowID)))" & vbCrLf
            Str_Select += vbCrLf

            Dim _Str_Select As String
            _Str_Select = ""
            _Str_Select += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            _Str_Select += Str_GetLocalVariables & vbCrLf
            _Str_Select += "SELECT * FROM " & vbCrLf
            _Str_Select += "(" & Str_Select & ")Q" & vbCrLf
            _Str_Select += "WHERE (1=1) " & vbCrLf
            ' Where_ filters the wrapped result, so it can use computed columns such as
            ' Sum_NotDelivered.
            _Str_Select += Where_ & vbCrLf
            _Str_Select += vbCrLf

            _Connectiion.Open()
            Com_.Connection = _Connectiion
            Com_.CommandTimeout = 2000
            Com_.CommandType = CommandType.Text
            Com_.CommandText = _Str_Select
            With Com_
                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@HO_OrganizationChart_ID", HO_OrganizationChart_ID_)
                .Parameters.AddWithValue("@WH_Warehouse_ID", WH_Warehouse_ID_)
            End With
            _DataAdapterDbase.SelectCommand = Com_
            _DataAdapterDbase.Fill(_DataSet)

        Catch ex As SqlClient.SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Select_For_Response"
            Throw
        Catch
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Select_For_Response"
            Throw
        Finally
            Com_.Dispose()
            _DataAdapterDbase.Dispose()
            If _Connectiion.State = ConnectionState.Open Then _Connectiion.Close()
        End Try
        Return _DataSet.Tables(0)
    End Function
    ''' <summary>
    ''' A line may be edited only while no output-document row refers to it. When it may not, Err_
    ''' holds the reason and the result is False.
    ''' </summary>
    Public Function CanEdit(ByVal RowID_ As Long, ByVal IsShowMsg_ As Boolean) As Boolean
        CanEdit = False
        ' Clearing Err_ first ensures the message shown or read later belongs to this check and
        ' not to an earlier call.
        Err_.ClearErr()
        Dim _WH_OutputDocD As New WH_OutputDocD
        ' Any output-document row that refers to this line blocks editing; the Persian message put
        ' in Err_.ErrDesc says the request is already used in delivery documents.
        If _WH_OutputDocD.IsExist_WH_RequestFromWarehouseD_ID(RowID_) = True Then
            Err_.ErrDesc = "این درخواست در حواله ها استفاده شده است، امکان ویرایش وجود ندارد"
            GoTo l_EndFunc
        End If
        CanEdit = True
l_EndFunc:
        ' The message is shown only when editing is refused and the caller asked for it; otherwise
        ' the caller reads Err_ itself.
        If CanEdit = False Then If IsShowMsg_ = True Then Err_.MsgErr()
    End Function
    ''' <summary>
    ''' Returns the header's warehouse for a line, or -1 when the line, its header or the query is
    ''' missing or fails.
    ''' </summary>
    Public Function Get_WH_Warehouse_ID(ByVal RowID_ As Long) As Long
        Get_WH_Warehouse_ID = -1
        Dim _Connectiion As New SqlClient.SqlConnection(CnString)
        Dim Com_ As New SqlClient.SqlCommand
        Try
            Dim Str_Select As String
            Str_Select = ""
            Str_Select += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Str_Select += "SELECT RFWH.WH_Warehouse_ID " & vbCrLf
            Str_Select += "FROM WH_RequestFromWarehouseD A" & vbCrLf
            ' The inner join means a line with no matching header returns no row, and therefore
            ' -1.
            Str_Select += "INNER JOIN WH_RequestFromWarehouseH RFWH ON A.WH_RequestFromWarehouseH_ID = RFWH.RowID" & vbCrLf
            Str_Select += "WHERE (A.RowID = @RowID)" & vbCrLf
            Str_Select += vbCrLf

            _Connectiion.Open()
            Com_.Connection = _Connectiion
            Com_.CommandTimeout = 2000
            Com_.CommandType = CommandType.Text
            Com_.CommandText = Str_Select
            Com_.Parameters.AddWithValue("@RowID", RowID_)
            Get_WH_Warehouse_ID = Validating.GetNumericValue(Com_.ExecuteScalar, -1)


        Catch ex As SqlClient.SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Get_WH_Warehouse_ID"
        Catch
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Get_WH_Warehouse_ID"
        Finally
            Com_ = Nothing
            If _Connectiion.State = ConnectionState.Open Then _Connectiion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Returns the header's organization-chart unit for a line through the same header join. It
    ''' gives -1 when either row is missing or when the query fails.
    ''' </summary>
    Public Function Get_HO_OrganizationChart_ID(ByVal RowID_ As Long) As Long
        Get_HO_OrganizationChart_ID = -1
        Dim _Connectiion As New SqlClient.SqlConnection(CnString)
        Dim Com_ As New SqlClient.SqlCommand
        Try
            Dim Str_Select As String
            Str_Select = ""
            Str_Select += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Str_Select += "SELECT RFWH.HO_OrganizationChart_ID " & vbCrLf
            Str_Select += "FROM WH_RequestFromWarehouseD A" & vbCrLf
            Str_Select += "INNER JOIN WH_RequestFromWarehouseH RFWH ON A.WH_RequestFromWarehouseH_ID = RFWH.RowID" & vbCrLf
            Str_Select += "WHERE (A.RowID = @RowID)" & vbCrLf
            Str_Select += vbCrLf

            _Connectiion.Open()
            Com_.Connection = _Connectiion
            Com_.CommandTimeout = 2000
            Com_.CommandType = CommandType.Text
            Com_.CommandText = Str_Select
            Com_.Parameters.AddWithValue("@RowID", RowID_)
            Get_HO_OrganizationChart_ID = Validating.GetNumericValue(Com_.ExecuteScalar, -1)


        Catch ex As SqlClient.SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Get_HO_OrganizationChart_ID"
        Catch
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Get_HO_OrganizationChart_ID"
        Finally
            Com_ = Nothing
            If _Connectiion.State = ConnectionState.Open Then _Connectiion.Close()
        End Try
    End Function
End Class
End Namespace
