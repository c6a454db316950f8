' Reads and writes the WF_NewProcessStep table, whose rows link the session's current company to a
' receiving user, both taken from ERP_Common.PublicVariables. Insert_ and
' Delete_By_SC_UserInfo_ID_Reciver run on the connection and transaction the caller supplies
' through the constructor or properties, so they join the caller's unit of work. Select_By_RowID
' and Get_Count_NewTasks instead open and close their own connection from CnString. Failures are
' recorded in the shared PublicVariables.Err_ object; the write methods then return False and the
' count returns 0, while the select rethrows.
Imports System.Data.SqlClient
Imports WelmeviaLibrary.WelmeviaSQL
Imports WelmeviaLibrary.WelmeviaValidation

Namespace Workflow
Public Class WF_NewProcessStep

  ''' <summary>
  ''' Prefix written into Err_.ErrRutine; the delete and the count append their own method name, the
  ''' other methods record it alone.
  ''' </summary>
  Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Workflow.WF_NewProcessStep."

  Public Const TableName_ As String = "WF_NewProcessStep"

  ''' <summary>
  ''' Column names, passed as the first array to SQL_Builder so each lines up with the value at the
  ''' same position in the second array.
  ''' </summary>
  Public Const RowID As String = "RowID"
  Public Const GN_Company_ID As String = "GN_Company_ID"
  Public Const SC_UserInfo_ID_Reciver As String = "SC_UserInfo_ID_Reciver"
  Public Const SC_Roles_ID_Reciver As String = "SC_Roles_ID_Reciver"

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

  ''' <summary>
  ''' Left Nothing by the parameterless constructor; Insert_ and the delete need both set first,
  ''' otherwise ExecuteNonQuery throws and they return False.
  ''' </summary>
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
  ''' Adds one row for the current company and user, and passing -1 as the receiver stores NULL
  ''' instead. Returns True once ExecuteNonQuery completes, without checking the affected row count,
  ''' and False if anything throws.
  ''' </summary>
  Public Function Insert_(ByVal SC_UserInfo_ID_Reciver_ As Object, ByVal UniqueIdentifierValue_ As String) As Boolean
    Dim Result_ As Boolean = False
    Dim SqlComm_ As New SqlCommand
    Try
      ' Example: Insert_(-1, key) writes a NULL receiver; such rows are later removed by the IS
      ' NULL branch of the delete but are never counted by Get_Count_NewTasks.
      If SC_UserInfo_ID_Reciver_ = -1 Then
        SC_UserInfo_ID_Reciver_ = DBNull.Value
      End If
      Dim GN_Company_ID_ As Integer = ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID
      Dim CurrentUser_ As Integer = ERP_Common.PublicVariables.CurrentUserInfo_.RowID
      Dim FDateInsert_ As String = WelmeviaLibrary.FarsiDate.strFarsiDate
      Dim FTimeInsert_ As String = WelmeviaLibrary.Common.Common.MyFormatTime
      ' Names and values are paired by position, e.g. GN_Company_ID with the company RowID and
      ' InsertedBy with the current user, so a new column must be added to both arrays at the same
      ' index.
      SqlComm_ = SQL_Builder.Build_Insert_Command(TableName_, _
                      New Object() {GN_Company_ID, SC_UserInfo_ID_Reciver, InsertedBy, FDateInsert, FTimeInsert, UniqueIdentifierValue}, _
                      New Object() {GN_Company_ID_, SC_UserInfo_ID_Reciver_, CurrentUser_, FDateInsert_, FTimeInsert_, UniqueIdentifierValue_})
      SqlComm_.Connection = Connection_
      SqlComm_.Transaction = Transaction_
      SqlComm_.ExecuteNonQuery()
      Result_ = True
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
  ''' Deletes the current company's rows addressed to the current user together with rows that have
  ''' no receiver, so NULL-receiver rows of the company are removed by whichever user calls it.
  ''' Returns False after recording the error if anything throws.
  ''' </summary>
  Public Function Delete_By_SC_UserInfo_ID_Reciver() As Boolean
    Dim Result_ As Boolean = False
    Dim SqlComm_ As New SqlCommand
    Try
      Dim CurrentCompanyInfo_ = ERP_Common.PublicVariables.CurrentCompanyInfo_
      Dim CurrentUserInfo_ = ERP_Common.PublicVariables.CurrentUserInfo_

      Dim SqlStr_ As String = ""
      SqlStr_ &= "DELETE WF_NewProcessStep " & vbNewLine
      SqlStr_ &= "WHERE (GN_Company_ID = @GN_Company_ID)" & vbNewLine
      'این فیلد نال است بنای برسن
      SqlStr_ &= "AND ((SC_UserInfo_ID_Reciver = @SC_UserInfo_ID_Reciver) OR (SC_UserInfo_ID_Reciver IS NULL) )" & vbNewLine
      SqlStr_ &= "" & vbNewLine

      With SqlComm_
        .Connection = Connection_
        .Transaction = Transaction_
        .CommandType = CommandType.Text
        .CommandText = SqlStr_
        ' Five minutes, i.e. 300 seconds.
        .CommandTimeout = 5 * 60
        With .Parameters
          .AddWithValue("@GN_Company_ID", ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID)
          .AddWithValue("@SC_UserInfo_ID_Reciver", ERP_Common.PublicVariables.CurrentUserInfo_.RowID)
        End With
        .ExecuteNonQuery()
        Result_ = True
      End With
    Catch SqlErr_ As SqlException
      With ERP_Common.PublicVariables.Err_
        .ErrDesc = SqlErr_.Message
        .ErrNumber = Err.Number & "/" & SqlErr_.ErrorCode
        .ErrRutine = ClassFullName_ & "Delete_By_SC_UserInfo_ID_Reciver"
      End With
    Catch ex As Exception
      With ERP_Common.PublicVariables.Err_
        .ErrDesc = Err.Description
        .ErrNumber = Err.Number
        .ErrRutine = ClassFullName_ & "Delete_By_SC_UserInfo_ID_Reciver"
      End With
    Finally
      SqlComm_.Dispose()
    End Try
    Return Result_
  End Function

  ''' <summary>
  ''' Reads the row with the given RowID on its own connection, outside Transaction_. Errors are
  ''' recorded in Err_ and rethrown, so the return is reached only after a successful fill; the
  ''' first filled table is returned and is empty when no row matches.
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
      ' Closes only if Open succeeded.
      If Cn_.State = Data.ConnectionState.Open Then Cn_.Close()
    End Try
    Return Ds_.Tables(0)
  End Function

  ''' <summary>
  ''' Counts the current company's rows whose receiver is exactly the current user, so NULL-receiver
  ''' rows are not included. Returns 0 if the connection or query fails.
  ''' </summary>
  Public Function Get_Count_NewTasks() As Integer
    Dim Result_ As Integer = 0
    Dim Cnn_ As New SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
    Dim SqlComm_ As New SqlCommand
    Try

      Dim SqlStr_ As String = ""
      ' Dirty reads: rows inserted by transactions not yet committed are counted, and the query
      ' does not wait on their locks.
      SqlStr_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
      SqlStr_ &= "SELECT COUNT(*) " & vbNewLine
      SqlStr_ &= "FROM WF_NewProcessStep A" & vbNewLine
      SqlStr_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
      SqlStr_ &= "AND (A.SC_UserInfo_ID_Reciver = @SC_UserInfo_ID_Reciver)" & vbNewLine
      SqlStr_ &= "" & vbNewLine

      Cnn_.Open()
      SqlComm_.Connection = Cnn_
      ' 2000 seconds, much longer than the delete's 300.
      SqlComm_.CommandTimeout = 2000
      SqlComm_.CommandType = CommandType.Text
      SqlComm_.CommandText = SqlStr_
      With SqlComm_.Parameters
        .AddWithValue("@GN_Company_ID", ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID)
        .AddWithValue("@SC_UserInfo_ID_Reciver", ERP_Common.PublicVariables.CurrentUserInfo_.RowID)
      End With
      ' The scalar goes through Validating.GetNumericValue with 0D as its second argument before
      ' conversion to Int32.
      Result_ = Convert.ToInt32(Validating.GetNumericValue(SqlComm_.ExecuteScalar, 0D))
    Catch e As SqlException
      With ERP_Common.PublicVariables.Err_
        .ErrDesc = e.Message
        .ErrNumber = Err.Number & "/" & e.ErrorCode
        .ErrRutine = ClassFullName_ & "Get_Count_NewTasks"
      End With
    Catch ex As Exception
      With ERP_Common.PublicVariables.Err_
        .ErrDesc = Err.Description
        .ErrNumber = Err.Number
        .ErrRutine = ClassFullName_ & "Get_Count_NewTasks"
      End With
    Finally
      SqlComm_ = Nothing
      If Cnn_.State = ConnectionState.Open Then
        Cnn_.Close()
      End If
    End Try
    Return Result_
  End Function

End Class
End Namespace
