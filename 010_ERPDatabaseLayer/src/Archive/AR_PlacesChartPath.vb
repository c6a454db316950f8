' Writes to and reads from the AR_PlacesChartPath table using column-name constants, parameter
' arrays and command builders from the imported library. Insert_ and Delete_ run on the Connection
' and Transaction supplied through the constructor or properties, so those must be set first, and
' committing is left to the caller. Select_By_RowID instead opens its own connection from CnString
' and closes it when done. Each method catches all exceptions, records the message, number and
' routine name on Err_, and reports failure through its return value rather than throwing.
Imports System.Data
Imports System.Data.SqlClient
Imports ERP_Common.PublicVariables
Imports WelmeviaLibrary.DataFunctions
Imports WelmeviaLibrary.DataDefinition
Imports WelmeviaLibrary.DataValidation
Imports WelmeviaLibrary.WelmeviaSQL.SQL_Builder
Imports ERP_Common

Namespace Archive
    Public Class AR_PlacesChartPath
        ''' <summary>
        ''' Prefix joined with the method name to fill ErrRutine, giving for example
        ''' "ERP_DatabaseLayer.Archive.AR_PlacesChartPath.Insert_".
        ''' </summary>
        Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Archive.AR_PlacesChartPath."

        Public Const TableName_ As String = "AR_PlacesChartPath"
        Public Const RowID As String = "RowID"
        Public Const AR_PlacesChart_ID As String = "AR_PlacesChart_ID"
        Public Const RowLevel As String = "RowLevel"
        Public Const AR_PlacesChart_ID_RowLevel As String = "AR_PlacesChart_ID_RowLevel"
        Public Const UniqueIdentifierValue As String = "UniqueIdentifierValue"

        Dim Transaction_ As SqlTransaction
        Property Transaction() As SqlTransaction
            Get
                Transaction = Transaction_
            End Get
            Set(ByVal value As SqlTransaction)
                Transaction_ = value
            End Set
        End Property

        Dim Connection_ As SqlConnection
        Property Connection() As SqlConnection
            Get
                Connection = Connection_
            End Get
            Set(ByVal value As SqlConnection)
                Connection_ = value
            End Set
        End Property


        ''' <summary>
        ''' Both values are stored as given, and Insert_ and Delete_ attach them to every command
        ''' they build.
        ''' </summary>
        Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
            Transaction_ = _Transaction
            Connection_ = _Connection
        End Sub

        ''' <summary>
        ''' Leaves Connection and Transaction unset, so assign them before calling Insert_ or
        ''' Delete_; Select_By_RowID needs neither.
        ''' </summary>
        Sub New()

        End Sub

        Function Insert_(ByVal AR_PlacesChart_ID_ As Long, ByVal RowLevel_ As Integer _
        , ByVal AR_PlacesChart_ID_RowLevel_ As Long, ByVal UniqueIdentifierValue_ As String) As Boolean
            Insert_ = False
            Dim Command As New SqlCommand
            Try
                ' The field and value arrays are matched by position, so the nth column receives
                ' the nth argument.
                Dim FieldsArray() As Object = {AR_PlacesChart_ID, RowLevel, AR_PlacesChart_ID_RowLevel, UniqueIdentifierValue}
                Dim ValuesArray() As Object = {AR_PlacesChart_ID_, RowLevel_, AR_PlacesChart_ID_RowLevel_, UniqueIdentifierValue_}
                Command = Build_Insert_Command(TableName_, FieldsArray, ValuesArray)
                Command.Connection = Connection_
                Command.Transaction = Transaction_
                Command.CommandTimeout = 300

                ' Insert_ becomes True only after execution succeeds; any exception leaves the
                ' initial False in place.
                Command.ExecuteNonQuery()
                Insert_ = True
            Catch ex As SqlException
                With Err_
                    .ErrDesc = ex.Message
                    ' SQL errors store the VB error number and the exception's error code joined
                    ' by a slash.
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Insert_"
                End With
            Catch
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Insert_"
                End With
            Finally
                ' Runs whether or not execution failed, releasing the command built for this call.
                Command.Dispose()
            End Try
        End Function

        Function Delete_(ByVal RowID_ As Long) As Boolean
            Delete_ = False
            Dim Command As New SqlCommand
            Try
                Dim FieldsArray() As Object = {RowID}
                Dim ValuesArray() As Object = {RowID_}
                ' Deletes rows whose RowID equals the argument; the affected-row count is ignored,
                ' so a row that does not exist still returns True.
                Command = Build_Delete_Command(TableName_, FieldsArray, ValuesArray)
                Command.Connection = Connection_
                Command.Transaction = Transaction_
                Command.CommandTimeout = 300

                Command.ExecuteNonQuery()
                Delete_ = True
            Catch ex As SqlException
                With Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Delete_"
                End With
            Catch
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Delete_"
                End With
            Finally
                Command.Dispose()
            End Try
        End Function

#Region "Select Functions"

        Function Select_By_RowID(ByVal RowID_ As Long) As DataTable
            Dim Ds As New DataSet
            Dim Da As New SqlDataAdapter
            ' Uses a fresh connection rather than Connection or Transaction, so the query runs
            ' outside any transaction the caller holds.
            Dim Cn As New SqlConnection(CnString)
            Dim Command As New SqlCommand
            Try
                Cn.Open()
                Command = Build_SelectAll_Command(TableName_, RowID & " = @" & RowID)
                Command.Connection = Cn
                Command.CommandTimeout = 2000
                Command.Parameters.AddWithValue("@" & RowID, RowID_)
                Da.SelectCommand = Command
                Da.Fill(Ds)

            Catch ex As SqlException
                With Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Select_By_RowID"
                End With
            Catch
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Select_By_RowID"
                End With
            Finally
                Command.Dispose()
                Da.Dispose()
                ' Closes the connection only if Open succeeded.
                If Cn.State = Data.ConnectionState.Open Then Cn.Close()
            End Try
            ' When the fill fails no table exists, so an empty DataTable is returned instead of
            ' Nothing.
            If Ds.Tables.Count > 0 Then Select_By_RowID = Ds.Tables(0) Else Select_By_RowID = New DataTable
        End Function

#End Region

    End Class
End Namespace
