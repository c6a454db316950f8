Imports System.Data.SqlClient
Imports ERP_Common
Imports ERP_Common.PublicVariables
Imports WelmeviaLibrary
Imports WelmeviaLibrary.WelmeviaSQL
Imports WelmeviaLibrary.WelmeviaValidation
Imports WelmeviaLibrary.Common
Imports WelmeviaLibrary.General
Imports WelmeviaLibrary.General.Common
Imports WelmeviaLibrary.General.MySetting


Namespace HumanAndOrganization

    ''' <summary>
    ''' Inserts, deletes and reads rows of the HO_OrganizationChartPath table. Insert_ and Delete_
    ''' run on the Connection and Transaction the caller supplies, either through the two-argument
    ''' constructor or through the properties, so several writes can commit or roll back together.
    ''' Those values must be set before either write is called. Select_By_RowID opens its own
    ''' connection from CnString and ignores both properties. Write failures are recorded in the
    ''' shared Err_ object and returned as False, while read failures are recorded and then
    ''' rethrown.
    ''' </summary>
    Public Class HO_OrganizationChartPath


#Region "High-Level Properties"

#Region "Common Table Members"
        ''' <summary>
        ''' Prefix for the routine name stored in Err_.ErrRutine. Each method appends its own name,
        ''' giving for example
        ''' "ERP_DatabaseLayer.HumanAndOrganization.HO_OrganizationChartPath.Insert_".
        ''' </summary>
        Const ClassFullName_ As String = "ERP_DatabaseLayer.HumanAndOrganization.HO_OrganizationChartPath."
        ''' <summary>
        ''' Table and column names are public constants, so callers can read the same columns from
        ''' returned tables without retyping the names.
        ''' </summary>
        Public Const TableName_ As String = "HO_OrganizationChartPath"
        Public Const RowID As String = "RowID"
        Public Const HO_OrganizationChart_ID As String = "HO_OrganizationChart_ID"
        Public Const RowLevel As String = "RowLevel"
        Public Const HO_OrganizationChart_ID_RowLevel As String = "HO_OrganizationChart_ID_RowLevel"
        Public Const UniqueIdentifierValue As String = "UniqueIdentifierValue"



#End Region

#Region "Structures"

#End Region

#End Region

#Region "Properties"
        ''' <summary>
        ''' Every write command enlists in this transaction. It must belong to Connection_ whenever
        ''' that connection has a transaction pending.
        ''' </summary>
        Dim Transaction_ As SqlTransaction
        Public Property [Transaction]() As SqlTransaction
            Get
                Return Transaction_
            End Get
            Set(ByVal value As SqlTransaction)
                Transaction_ = value
            End Set
        End Property

        ''' <summary>
        ''' Insert_ and Delete_ use this connection but never open it, so it must already be open. A
        ''' closed connection makes ExecuteNonQuery throw, which the generic Catch turns into a
        ''' False result.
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
    

#End Region

#Region "Methods"

        Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)

            Transaction_ = _Transaction
            Connection_ = _Connection

        End Sub

        ''' <summary>
        ''' Leaves both fields Nothing, so only Select_By_RowID works until Connection is assigned.
        ''' </summary>
        Public Sub New()


        End Sub

#Region "CRUD"

        ''' <summary>
        ''' Returns True once the insert runs without an exception. Any error is swallowed into Err_
        ''' and returns False, so callers must check the result and read Err_ for the cause.
        ''' </summary>
        Public Function Insert_( _
                                 ByVal HO_OrganizationChart_ID_ As Int64, _
                                 ByVal RowLevel_ As Int32, _
                                 ByVal HO_OrganizationChart_ID_RowLevel_ As Int64, _
                                 ByVal UniqueIdentifierValue_ As String _
                               ) As Boolean


            Dim Res_ As Boolean = False
            ' Created up front so the Finally block always has a command to dispose, even when the
            ' builder throws.
            Dim Cmd_ As New SqlCommand

            Try

                ' Names in CN_ and values in Val_ are paired by position, so both arrays must keep
                ' the same order and length.
                Dim CN_() As Object = {HO_OrganizationChart_ID, _
                                        RowLevel, _
                                        HO_OrganizationChart_ID_RowLevel, _
                                        UniqueIdentifierValue}

                Dim Val_() As Object = {HO_OrganizationChart_ID_, _
                                        RowLevel_, _
                                         HO_OrganizationChart_ID_RowLevel_, _
                                         UniqueIdentifierValue_}

                Cmd_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Insert_Command(TableName_, CN_, Val_)

                Cmd_.Connection = Connection_
                Cmd_.Transaction = Transaction_

                ' The timeout is in seconds: writes get 300, while the read below gets 2000.
                Cmd_.CommandTimeout = 300
                Cmd_.ExecuteNonQuery()
                Res_ = True

            Catch Ex_Sql As SqlException

                Err_.ErrDesc = Ex_Sql.Message
                Err_.ErrNumber = Err().Number & "/" & Ex_Sql.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Insert_"

            Catch ex_ As Exception

                Err_.ErrDesc = Err().Description
                Err_.ErrNumber = Err().Number
                Err_.ErrRutine = ClassFullName_ & "Insert_"

            Finally
                Cmd_.Dispose()
            End Try

            Return Res_

        End Function


        ''' <summary>
        ''' Deletes by RowID alone. The affected-row count from ExecuteNonQuery is ignored, so a
        ''' RowID matching no row still returns True.
        ''' </summary>
        Public Function Delete_(ByVal RowID_ As Int64) As Boolean

            Dim Res_ As Boolean = False
            Dim Cmd_ As New SqlCommand

            Try

                Dim CN_() As Object = {RowID}
                Dim Val_() As Object = {RowID_}

                Cmd_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Delete_Command(TableName_, CN_, Val_)

                Cmd_.Connection = Connection_
                Cmd_.Transaction = Transaction_

                Cmd_.CommandTimeout = 300
                Cmd_.ExecuteNonQuery()
                Res_ = True

            Catch Ex_Sql As SqlException

                Err_.ErrDesc = Ex_Sql.Message
                Err_.ErrNumber = Err().Number & "/" & Ex_Sql.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Delete_"

            Catch ex_ As Exception

                Err_.ErrDesc = Err().Description
                Err_.ErrNumber = Err().Number
                Err_.ErrRutine = ClassFullName_ & "Delete_"

            Finally
                Cmd_.Dispose()
            End Try

            Return Res_

        End Function


        ''' <summary>
        ''' Returns the first table the adapter fills. An unknown RowID gives an empty table that
        ''' still has the columns.
        ''' </summary>
        Public Function Select_By_RowID( _
                                         ByVal RowID_ As Int64 _
                                       ) As DataTable

            Dim myDataSet As New DataSet
            Dim myAdapter As New SqlDataAdapter
            ' This separate connection runs the read outside whatever Transaction the caller set
            ' on this object.
            Dim cn_ As New SqlConnection(CnString)
            Dim myCommand As New SqlCommand
            Try
                

                cn_.Open()
                ' The filter text names @RowID, and the parameter is added to the built command
                ' before the adapter executes it.
                myCommand = SQL_Builder.Build_SelectAll_Command(TableName_, " RowID = @RowID")
                myCommand.Connection = cn_
                myCommand.CommandTimeout = 2000
                myCommand.Parameters.AddWithValue("@RowID", RowID_)

                myAdapter.SelectCommand = myCommand
                myAdapter.Fill(myDataSet)

            Catch Ex_Sql As SqlException

                ' Unlike the writes, the read records the error in Err_ and then rethrows it, so
                ' callers get the exception rather than a flag.
                Err_.ErrDesc = Ex_Sql.Message
                Err_.ErrNumber = Err().Number & "/" & Ex_Sql.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
                Throw

            Catch ex_ As Exception

                Err_.ErrDesc = Err().Description
                Err_.ErrNumber = Err().Number
                Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
                Throw

            Finally
                myCommand.Dispose()
                myAdapter.Dispose()
                ' The connection is closed only if Open succeeded. The command and adapter are
                ' disposed first.
                If cn_.State = ConnectionState.Open Then cn_.Close()
            End Try

            Return myDataSet.Tables(0)

        End Function


 

#End Region

#End Region


    End Class

End Namespace
