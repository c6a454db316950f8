' Writes and reads rows of the WF_Process table, each tying the current company to a workflow and
' to a process status from Enums.WF_Fix_ProcessStatus. Insert_ and Update_ run on the caller's
' Connection_ and Transaction_, which must be set through the constructor or properties before
' either is called. Select_By_RowID opens its own connection from CnString instead. Update_
' records the updating user, date, time and server time, and increments the row version alongside
' the new status.
Imports System.Data.SqlClient
Imports WelmeviaLibrary.WelmeviaSQL
Imports ERP_Common

Namespace Workflow
Public Class WF_Process

  Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Workflow.WF_Process."

  Public Const TableName_ As String = "WF_Process"

  Public Const RowID As String = "RowID"
  Public Const GN_Company_ID As String = "GN_Company_ID"
  ''' <summary>
  ''' WF_Workflow_ID and WF_Fix_ProcessStatus_ID are the columns specific to this table; the rest
  ''' match the bookkeeping columns of WF_NewProcessStep.
  ''' </summary>
  Public Const WF_Workflow_ID As String = "WF_Workflow_ID"
  Public Const WF_Fix_ProcessStatus_ID As String = "WF_Fix_ProcessStatus_ID"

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
  Public Const RowUpdateVersion As String = "RowUpdateVersion"
  Public Const UniqueIdentifierValue As String = "UniqueIdentifierValue"

  Private Transaction_ As SqlTransaction
  Private Connection_ As SqlConnection

  Public Property Transaction() As SqlTransaction
    Get
      Return Transaction_
    End Get
    Set(ByVal Value As SqlTransaction)
      Transaction_ = Value
    End Set
  End Property

  Public Property Connection() As SqlConnection
    Get
      Return Connection_
    End Get
    Set(ByVal Value As SqlConnection)
      Connection_ = Value
    End Set
  End Property

  Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
    Transaction_ = _Transaction
    Connection_ = _Connection
  End Sub

  Sub New()
  End Sub

  ''' <summary>
  ''' Returns True only when the insert reports at least one affected row; on any exception it
  ''' records the error in Err_ and returns False. The status goes to the builder as the enum value
  ''' itself.
  ''' </summary>
  Public Function Insert_(ByVal WF_Workflow_ID_ As Long, _
                          ByVal WF_Fix_ProcessStatus_ID_ As Enums.WF_Fix_ProcessStatus, _
                          ByVal RowDesc_ As String, _
                          ByVal UniqueIdentifierValue_ As String) As Boolean
    Dim Result_ As Boolean = False
    Dim SqlComm_ As New SqlCommand
    Try
      Dim GN_Company_ID_ As Integer = ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID
      Dim CurrentUser_ As Integer = ERP_Common.PublicVariables.CurrentUserInfo_.RowID
      Dim FDateInsert_ As String = WelmeviaLibrary.FarsiDate.strFarsiDate
      Dim FTimeInsert_ As String = WelmeviaLibrary.Common.Common.MyFormatTime
      ' Eight names and eight values paired by position: RowDesc and UniqueIdentifierValue come
      ' from the caller, while company, user, date and time come from the session and the library.
      SqlComm_ = SQL_Builder.Build_Insert_Command(TableName_, _
                      New Object() {GN_Company_ID, WF_Workflow_ID, WF_Fix_ProcessStatus_ID, UniqueIdentifierValue, RowDesc, InsertedBy, FDateInsert, FTimeInsert}, _
                      New Object() {GN_Company_ID_, WF_Workflow_ID_, WF_Fix_ProcessStatus_ID_, UniqueIdentifierValue_, RowDesc_, CurrentUser_, FDateInsert_, FTimeInsert_})
      SqlComm_.Connection = Connection_
      SqlComm_.Transaction = Transaction_
      If SqlComm_.ExecuteNonQuery() > 0 Then
        Result_ = True
      End If
    Catch SqlErr_ As SqlException
      With ERP_Common.PublicVariables.Err_
        .ErrDesc = SqlErr_.Message
        .ErrNumber = Err.Number & "/" & SqlErr_.ErrorCode
        .ErrRutine = ClassFullName_
      End With
    Catch ex As Exception
      With ERP_Common.PublicVariables.Err_
        .ErrDesc = Err.Description
        .ErrNumber = Err.Number
        .ErrRutine = ClassFullName_
      End With
    Finally
      SqlComm_.Dispose()
    End Try
    Return Result_
  End Function

  ''' <summary>
  ''' Sets a new status on the row with RowID_ and returns True only if such a row was changed. Only
  ''' SqlException is caught, and it is shown through Msg.ErrSql with the text from
  ''' GetFarsiException rather than stored in Err_; any other exception reaches the caller.
  ''' </summary>
  Public Function Update_(ByVal RowID_ As Long, ByVal WF_Fix_ProcessStatus_ID_ As Enums.WF_Fix_ProcessStatus) As Boolean
    Dim Result_ As Boolean = False
    Dim SqlComm_ As New SqlCommand
    Try
      Dim CurrentUser_ As Integer = ERP_Common.PublicVariables.CurrentUserInfo_.RowID
      Dim FDateUpdate_ As String = WelmeviaLibrary.FarsiDate.strFarsiDate
      Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime
      ' Each value carries the <<Sql_Keyword>> prefix before a SQL expression instead of a plain
      ' value: GETDATE() for the server clock, and RowUpdateVersion + 1 so the stored version
      ' rises by one per update, e.g. from 4 to 5.
      Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
      Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

      SqlComm_ = SQL_Builder.Build_Update_Command(TableName_, _
                   New Object() {WF_Fix_ProcessStatus_ID, UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime, RowUpdateVersion}, _
                   New Object() {WF_Fix_ProcessStatus_ID_, CurrentUser_, FDateUpdate_, FTimeUpdate_, UpdateServerDateTime_, RowUpdateVersion_}, _
                   "(RowID = @RowID)")
      SqlComm_.Connection = Connection_
      SqlComm_.Transaction = Transaction_
      ' Added after building because the WHERE text given to the builder refers to @RowID by name.
      SqlComm_.Parameters.AddWithValue("@RowID", RowID_)
      If SqlComm_.ExecuteNonQuery() > 0 Then
        Result_ = True
      End If

    Catch SqlErr_ As SqlException
      WelmeviaLibrary.Msg.ErrSql(WelmeviaLibrary.Msg.GetFarsiException(SqlErr_))
    Finally
      SqlComm_.Dispose()
    End Try
    Return Result_
  End Function

  ''' <summary>
  ''' Follows the same pattern as in WF_NewProcessStep: it uses its own connection outside
  ''' Transaction_, records the error in Err_ and rethrows, and returns the first filled table,
  ''' which is empty when no row has that RowID.
  ''' </summary>
  Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable
    Dim Ds_ As New Data.DataSet
    Dim Da_ As New SqlClient.SqlDataAdapter
    Dim Cn_ As New SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
    Dim Comm_ As New SqlClient.SqlCommand
    Try
      Cn_.Open()
      Comm_ = SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")

      Comm_.Connection = Cn_
      Comm_.Parameters.AddWithValue("@RowID", RowID_)

      Da_.SelectCommand = Comm_
      Da_.Fill(Ds_)

    Catch SqlErr_ As SqlClient.SqlException
      With ERP_Common.PublicVariables.Err_
        .ErrDesc = SqlErr_.Message
        .ErrNumber = Err.Number & "/" & SqlErr_.ErrorCode
        .ErrRutine = ClassFullName_
      End With
      Throw
    Catch ex As Exception
      With ERP_Common.PublicVariables.Err_
        .ErrDesc = Err.Description
        .ErrNumber = Err.Number
        .ErrRutine = ClassFullName_
      End With
      Throw
    Finally
      Comm_.Dispose()
      Da_.Dispose()
      If Cn_.State = Data.ConnectionState.Open Then Cn_.Close()
    End Try
    Return Ds_.Tables(0)
  End Function

End Class
End Namespace
