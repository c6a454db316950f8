' Writes single-column changes to one row of the account transaction table, deletes a row and
' reads a row back, each keyed by RowID. The update and delete methods build their SQL through the
' shared SQL_Builder and then run it on the class's Connection_ and Transaction_, so those must be
' set before any of them is called, and their effects commit or roll back with that transaction.
' Select_By_RowID instead opens its own connection from CnString and closes it itself. No method
' rethrows: a failure shows up as a False or empty result, with the message, number and routine
' name left in Err_.
Option Strict On
Imports System.Data.SqlClient
Imports ERP_Common.PublicVariables

Namespace Banking
Partial Public Class BN_AccountTransaction

    'Columns---------------->
    '<-------------------------------------------End Of Columns

#Region "Update"
    ''' <summary>
    ''' Sets the IsTransfered column of the row with the given RowID and returns True only if at
    ''' least one row was affected, so a RowID that matches nothing gives False while Err_ is left
    ''' untouched.
    ''' </summary>
    Public Function Update_IsTransfered(ByVal RowID_ As Long, _
                                        ByVal IsTransfered_ As Boolean) As Boolean
        Dim ReturnValue As Boolean = False

        ' Created up front so that the Finally block has a command to dispose even if the builder
        ' call throws before a new command is assigned.
        Dim Command_ As New SqlCommand
        Try
            ' The builder receives parallel arrays of column names and values plus the WHERE text;
            ' this method adds the @RowID value itself below, and it must be added before
            ' ExecuteNonQuery or SQL Server rejects the undeclared variable.
            Command_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, _
                                                        New Object() {IsTransfered}, _
                                                        New Object() {IsTransfered_}, _
                                                        "(RowID = @RowID)")
            ' Binding to the class's connection and transaction makes the update part of the
            ' caller's unit of work; SqlClient refuses to run a command on a connection with a
            ' pending transaction unless the command is enlisted in that transaction.
            Command_.Connection = Me.Connection_
            Command_.Transaction = Me.Transaction_

            Command_.Parameters.AddWithValue("@RowID", RowID_)
            ' ExecuteNonQuery returns the number of affected rows, so 0 means no row had that
            ' RowID.
            If Command_.ExecuteNonQuery() > 0 Then
                ReturnValue = True
            End If

        Catch SqlExcept As SqlException
            Err_.ErrDesc = SqlExcept.Message
            ' Stored as "<Err.Number>/<ErrorCode>", joining VB's error number with the
            ' SqlException's ErrorCode.
            Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(SqlExcept.ErrorCode)
            Err_.ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountTransaction.Update_IsTransfered"
        Catch ex As Exception
            ' Reads the description and number from VB's Err object rather than from ex; inside a
            ' Catch block, Err reflects the exception that was just caught.
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = CStr(Err.Number)
            Err_.ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountTransaction.Update_IsTransfered"
        Finally
            Command_.Dispose()
        End Try

        ' False here means either that an error was caught and recorded in Err_, or that no row
        ' matched.
        Return ReturnValue
    End Function

    ''' <summary>
    ''' Same pattern as Update_IsTransfered but for the Transfer_UserName column; the string is
    ''' written exactly as given, and the method returns True only when a row was affected.
    ''' </summary>
    Public Function Update_Transfer_UserName(ByVal RowID_ As Long, _
                                             ByVal Transfer_UserName_ As String) As Boolean
        Dim ReturnValue As Boolean = False

        Dim Command_ As New SqlCommand
        Try
            Command_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, _
                                                        New Object() {Transfer_UserName}, _
                                                        New Object() {Transfer_UserName_}, _
                                                        "(RowID = @RowID)")
            Command_.Connection = Me.Connection_
            Command_.Transaction = Me.Transaction_

            Command_.Parameters.AddWithValue("@RowID", RowID_)
            If Command_.ExecuteNonQuery() > 0 Then
                ReturnValue = True
            End If

        Catch SqlExcept As SqlException
            Err_.ErrDesc = SqlExcept.Message
            Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(SqlExcept.ErrorCode)
            Err_.ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountTransaction.Update_Transfer_UserName"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = CStr(Err.Number)
            Err_.ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountTransaction.Update_Transfer_UserName"
        Finally
            Command_.Dispose()
        End Try

        Return ReturnValue
    End Function

    ''' <summary>
    ''' Unlike the flag updates, this returns True whenever the statement runs without an exception,
    ''' even if no row matches the RowID; the date arrives as a String, so the stored format is
    ''' whatever the caller supplies.
    ''' </summary>
    Public Function Update_FDateLastSarresidInterest(ByVal RowID_ As Long, _
                                                     ByVal FDateLastSarresidInterest_ As String) As Boolean
        Dim ReturnValue As Boolean = False

        Dim Command_ As New SqlCommand
        Try
            Command_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, _
                                                        New Object() {FDateLastSarresidInterest}, _
                                                        New Object() {FDateLastSarresidInterest_}, _
                                                        "(RowID = @RowID)")
            Command_.Connection = Me.Connection_
            Command_.Transaction = Me.Transaction_

            Command_.Parameters.AddWithValue("@RowID", RowID_)
            ' The affected-row count is discarded, which is why a missing row still yields True.
            Command_.ExecuteNonQuery()
            ReturnValue = True
        Catch SqlExcept As SqlException
            Err_.ErrDesc = SqlExcept.Message
            Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(SqlExcept.ErrorCode)
            Err_.ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountTransaction.Update_FDateLastSarresidInterest"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = CStr(Err.Number)
            Err_.ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountTransaction.Update_FDateLastSarresidInterest"
        Finally
            Command_.Dispose()
        End Try

        Return ReturnValue
    End Function
    ''' <summary>
    ''' Sets the HasAccountingDocument flag and returns True only if a row was affected, matching
    ''' the other Boolean-column updates.
    ''' </summary>
    Public Function Update_HasAccountingDocument(ByVal RowID_ As Long, _
                                                     ByVal HasAccountingDocument_ As Boolean) As Boolean
        Dim ReturnValue As Boolean = False

        Dim Command_ As New SqlCommand
        Try
            Command_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, _
                                                        New Object() {HasAccountingDocument}, _
                                                        New Object() {HasAccountingDocument_}, _
                                                        "(RowID = @RowID)")
            Command_.Connection = Me.Connection_
            Command_.Transaction = Me.Transaction_

            Command_.Parameters.AddWithValue("@RowID", RowID_)
            If Command_.ExecuteNonQuery() > 0 Then
                ReturnValue = True
            End If

        Catch SqlExcept As SqlException
            Err_.ErrDesc = SqlExcept.Message
            Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(SqlExcept.ErrorCode)
            Err_.ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountTransaction.Update_HasAccountingDocument"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = CStr(Err.Number)
            Err_.ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountTransaction.Update_HasAccountingDocument"
        Finally
            Command_.Dispose()
        End Try

        Return ReturnValue
    End Function
    ''' <summary>
    ''' Sets the IsAccountingDocumentPriceCorrect flag; it returns False both on a caught error and
    ''' when the RowID matches no row.
    ''' </summary>
    Public Function Update_IsAccountingDocumentPriceCorrect(ByVal RowID_ As Long, _
                                                            ByVal IsAccountingDocumentPriceCorrect_ As Boolean) As Boolean
        Dim ReturnValue As Boolean = False

        Dim Command_ As New SqlCommand
        Try
            Command_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, _
                                                        New Object() {IsAccountingDocumentPriceCorrect}, _
                                                        New Object() {IsAccountingDocumentPriceCorrect_}, _
                                                        "(RowID = @RowID)")
            Command_.Connection = Me.Connection_
            Command_.Transaction = Me.Transaction_

            Command_.Parameters.AddWithValue("@RowID", RowID_)
            If Command_.ExecuteNonQuery() > 0 Then
                ReturnValue = True
            End If

        Catch SqlExcept As SqlException
            Err_.ErrDesc = SqlExcept.Message
            Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(SqlExcept.ErrorCode)
            Err_.ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountTransaction.Update_IsAccountingDocumentPriceCorrect"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = CStr(Err.Number)
            Err_.ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountTransaction.Update_IsAccountingDocumentPriceCorrect"
        Finally
            Command_.Dispose()
        End Try

        Return ReturnValue
    End Function
    ''' <summary>
    ''' Sets the IsAccountingDocumentBalance flag and follows the same affected-row test as the
    ''' other flag updates.
    ''' </summary>
    Public Function Update_IsAccountingDocumentBalance(ByVal RowID_ As Long, _
                                                       ByVal IsAccountingDocumentBalance_ As Boolean) As Boolean
        Dim ReturnValue As Boolean = False

        Dim Command_ As New SqlCommand
        Try
            Command_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, _
                                                        New Object() {IsAccountingDocumentBalance}, _
                                                        New Object() {IsAccountingDocumentBalance_}, _
                                                        "(RowID = @RowID)")
            Command_.Connection = Me.Connection_
            Command_.Transaction = Me.Transaction_

            Command_.Parameters.AddWithValue("@RowID", RowID_)
            If Command_.ExecuteNonQuery() > 0 Then
                ReturnValue = True
            End If

        Catch SqlExcept As SqlException
            Err_.ErrDesc = SqlExcept.Message
            Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(SqlExcept.ErrorCode)
            Err_.ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountTransaction.Update_IsAccountingDocumentBalance"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = CStr(Err.Number)
            Err_.ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountTransaction.Update_IsAccountingDocumentBalance"
        Finally
            Command_.Dispose()
        End Try

        Return ReturnValue
    End Function
    ''' <summary>
    ''' Writes a Decimal sort position; like Update_FDateLastSarresidInterest, it reports True on
    ''' any error-free run regardless of how many rows were affected.
    ''' </summary>
    Public Function Update_SortIndex(ByVal RowID_ As Long, _
                                     ByVal SortIndex_ As Decimal) As Boolean
        Dim ReturnValue As Boolean = False

        Dim Command_ As New SqlCommand
        Try
            Command_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, _
                                                        New Object() {SortIndex}, _
                                                        New Object() {SortIndex_}, _
                                                        "(RowID = @RowID)")
            Command_.Connection = Me.Connection_
            Command_.Transaction = Me.Transaction_

            Command_.Parameters.AddWithValue("@RowID", RowID_)
            Command_.ExecuteNonQuery()
            ReturnValue = True
        Catch SqlExcept As SqlException
            Err_.ErrDesc = SqlExcept.Message
            Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(SqlExcept.ErrorCode)
            Err_.ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountTransaction.Update_SortIndex"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = CStr(Err.Number)
            Err_.ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountTransaction.Update_SortIndex"
        Finally
            Command_.Dispose()
        End Try

        Return ReturnValue
    End Function
#End Region

#Region "Delete"
    ''' <summary>
    ''' Removes the row whose RowID column equals RowID_; True means the statement ran without
    ''' error, not that a row existed, so deleting an already removed row still returns True.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Long) As Boolean
        Dim ReturnValue As Boolean = False

        Dim Command_ As New SqlCommand
        Try
            ' Here the builder receives the key column and its value instead of a WHERE text, so
            ' this method adds no @RowID parameter.
            Command_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Delete_Command(TableName_, _
                                                        New Object() {RowID}, _
                                                        New Object() {RowID_})

            Command_.Connection = Me.Connection_
            Command_.Transaction = Me.Transaction_
            ' Allows up to 300 seconds, instead of the 30-second SqlCommand default that the
            ' update methods keep.
            Command_.CommandTimeout = 300
            Command_.ExecuteNonQuery()
            ReturnValue = True

        Catch SqlExcept As SqlException
            Err_.ErrDesc = SqlExcept.Message
            Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(SqlExcept.ErrorCode)
            Err_.ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountTransaction.Delete_"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = CStr(Err.Number)
            Err_.ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountTransaction.Delete_"
        Finally
            Command_.Dispose()
        End Try

        Return ReturnValue
    End Function
#End Region

#Region "Select"
    ''' <summary>
    ''' Reads every column of the row with the given RowID over a separate connection opened from
    ''' CnString, so it does not run inside Transaction_ and does not depend on Connection_ being
    ''' set.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable
        Dim DataSet_ As New DataSet
        Dim DataAdapter As New SqlDataAdapter
        Dim ConnectionString_ As New SqlConnection(CnString)
        Dim Command_ As New SqlCommand
        Try
            ' The connection is opened explicitly, and Fill leaves an already open connection
            ' open, which is why Finally closes it when State is Open.
            ConnectionString_.Open()
            Command_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_SelectAll_Command(TableName_, _
                                                        "RowID = @RowID")
            Command_.Connection = ConnectionString_
            ' A 2000-second limit, much longer than the delete's 300 seconds.
            Command_.CommandTimeout = 2000
            Command_.Parameters.AddWithValue("@RowID", RowID_)
            DataAdapter.SelectCommand = Command_
            ' Fill adds the result set to DataSet_ as its first table.
            DataAdapter.Fill(DataSet_)
        Catch SqlExcept As SqlException
            Err_.ErrDesc = SqlExcept.Message
            Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(SqlExcept.ErrorCode)
            Err_.ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountTransaction.Select_By_RowID"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = CStr(Err.Number)
            Err_.ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountTransaction.Select_By_RowID"
        Finally
            Command_.Dispose()
            DataAdapter.Dispose()
            ' The check avoids closing a connection that never opened, for example when Open
            ' itself threw.
            If ConnectionString_.State = ConnectionState.Open Then
                ConnectionString_.Close()
            End If
        End Try

        ' If opening, building or filling failed, DataSet_ holds no tables, and a new empty
        ' DataTable is returned so callers never get Nothing; they must check Err_ to tell a
        ' failure from an empty result.
        If DataSet_.Tables.Count = 0 Then
            Return New DataTable
        End If
        Return DataSet_.Tables(0)
    End Function
#End Region

End Class
End Namespace
