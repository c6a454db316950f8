Imports System.Data.SqlClient
Imports WelmeviaLibrary.WelmeviaSQL
Imports WelmeviaLibrary.WelmeviaValidation
Imports ERP_Common

Namespace General

 ''' <summary>
 ''' Data access for the GN_Fix_Systems table. Reads open their own connection from
 ''' PublicVariables.CnString, while the update runs on the caller's Connection_ and Transaction_.
 ''' Every method records failures in PublicVariables.Err_.
 ''' </summary>
 Public Class GN_Fix_Systems

  ''' <summary>
  ''' Prefix for ErrRutine, so a failure in Select_All is logged as
  ''' "ERP_DatabaseLayer.General.GN_Fix_Systems.Select_All".
  ''' </summary>
  Private Const ClassFullName_ = "ERP_DatabaseLayer.General.GN_Fix_Systems."
   Public Const TableName_ = "GN_Fix_Systems"
  
#Region "Properties"
  ''' <summary>
  ''' Column names of GN_Fix_Systems; the update passes two of these as the field names it writes.
  ''' </summary>
  Public Const RowID = "RowID"
  Public Const RowName = "RowName"
  Public Const RowDesc = "RowDesc"
  Public Const HardDiskPath_Default_For_GN_AppendixFolder = "HardDiskPath_Default_For_GN_AppendixFolder"
Public Const FolderSlashSeparated_Default_For_GN_AppendixFolder = "FolderSlashSeparated_Default_For_GN_AppendixFolder"
Public Const UniqueIdentifierValue = "UniqueIdentifierValue"
#End Region

   ''' <summary>
   ''' Only the update uses these; the read methods ignore them and open a separate connection, so
   ''' they do not run inside this transaction.
   ''' </summary>
   Private Transaction_ As SqlTransaction
  Private Connection_ As SqlClient.SqlConnection

  Property Transaction() As SqlTransaction
   Get
    Return Transaction_
   End Get
   Set(ByVal value As SqlTransaction)
    Transaction_ = value
   End Set
  End Property
  Property Connection() As SqlClient.SqlConnection
   Get
    Return Connection_
   End Get
   Set(ByVal value As SqlClient.SqlConnection)
    Connection_ = value
   End Set
  End Property

  ''' <summary>
  ''' Use this constructor, or set both properties, before calling the update, because the
  ''' parameterless one leaves Connection_ and Transaction_ as Nothing.
  ''' </summary>
  Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlClient.SqlConnection)
   Transaction_ = _Transaction
   Connection_ = _Connection
  End Sub
  Sub New()
  End Sub


  ''' <summary>
  ''' Returns all columns of the row whose RowID matches, or an empty table when none does; errors
  ''' are recorded and then rethrown, so the Return is reached only on success.
  ''' </summary>
  Public Function Select_By_RowID(ByVal RowID_ As Int64) As DataTable
   Dim Ds As New DataSet
   Dim MyAdp As New SqlClient.SqlDataAdapter
   Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
   Dim Com As New SqlClient.SqlCommand
   Try
    Cn.Open()
    ' The builder supplies the SELECT text with the RowID filter, and the value is bound as a
    ' parameter below.
    Com = SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
    Com.Connection = Cn
    Com.Parameters.AddWithValue("@RowID", RowID_)
    MyAdp.SelectCommand = Com
    MyAdp.Fill(Ds)
   Catch Ex As SqlClient.SqlException
    With PublicVariables.Err_
     .ErrDesc = Ex.Message
     ' Joins the VB Err.Number and the SqlException ErrorCode with "/" so both codes are kept.
     .ErrNumber = Err.Number & "/" & Ex.ErrorCode
     .ErrRutine = ClassFullName_ & "Select_By_RowID"
    End With
    Throw
   Catch Ex As Exception
    With PublicVariables.Err_
     .ErrDesc = Err.Description
     .ErrNumber = Err.Number
     .ErrRutine = ClassFullName_ & "Select_By_RowID"
    End With
    Throw
   Finally
    Com.Dispose()
    MyAdp.Dispose()
    If Cn.State = ConnectionState.Open Then Cn.Close()
   End Try
   Return Ds.Tables(0)
  End Function
   ''' <summary>
   ''' Wraps the base query in derived table Q and appends Where_ verbatim after WHERE (1=1), so
   ''' Where_ must be empty or start with AND and name Q's columns; for example "AND RowID = 3"
   ''' gives "WHERE (1=1) AND RowID = 3", and "" returns every row.
   ''' </summary>
   public function Select_All(ByVal Where_ as String) As DataTable 
  Dim Ds As New DataSet
  Dim MyAdp As New SqlClient.SqlDataAdapter
  Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
  Dim Com As New SqlClient.SqlCommand
  Try
   Dim sqlTxt as String = ""
   sqlTxt +="SELECT A.*" & vbCrLf
   sqlTxt +="FROM GN_Fix_Systems A " & vbCrLf 
   sqlTxt +="WHERE (1=1)" & vbCrLf 
   sqlTxt +="" & vbCrLf
   Dim FinalSQLTxt as String = ""
   ' Sent in the same batch so the read takes no shared locks; it may see rows that other
   ' transactions have not yet committed.
   FinalSQLTxt +=" SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
   FinalSQLTxt +="SELECT * FROM " & vbCrLf
   FinalSQLTxt +="(" & sqlTxt & ")Q" & vbcrlf
   FinalSQLTxt +="WHERE (1=1) " & vbCrLf
   FinalSQLTxt +=Where_ & vbCrLf
   FinalSQLTxt +="" & vbCrLf
   Cn.Open()
   Com.Connection = Cn
   Com.CommandType = CommandType.Text
   Com.CommandText = FinalSQLTxt
   MyAdp.SelectCommand = com
   MyAdp.Fill(Ds)
  Catch Ex As SqlClient.SqlException
   With PublicVariables.Err_
    .ErrDesc = Ex.Message
    .ErrNumber = Err.Number & "/" & Ex.ErrorCode
    .ErrRutine = ClassFullName_ & "Select_All"
   End With
   Throw
  Catch Ex As Exception
   With PublicVariables.Err_
    .ErrDesc = Err.Description
    .ErrNumber = Err.Number
    .ErrRutine = ClassFullName_ & "Select_All"
   End With
   Throw
  Finally
   Com.Dispose()
   MyAdp.Dispose()
   If Cn.State = ConnectionState.Open Then Cn.Close()
  End Try
		Return Ds.Tables(0)
	 End Function

   
   #Region "Update HardDiskPath_Default_For_GN_AppendixFolder"
  ''' <summary>
  ''' Writes both appendix-folder defaults of one row. It returns True only when at least one row is
  ''' affected. Errors are recorded in Err_ but not rethrown, so False can mean either no matching
  ''' row or a failure, and callers must check Err_ to tell them apart.
  ''' </summary>
  Public Function Update_HardDiskPath_Default_For_GN_AppendixFolder( _
  ByVal                   RowID_                                 As Int64, _ 
                   ByVal    HardDiskPath_Default_For_GN_AppendixFolder_    As String, _ 
  ByVal                   FolderSlashSeparated_Default_For_GN_AppendixFolder_                                 As String _    
                                  )  As Boolean
   Dim Success As Boolean = False
   Dim Com As New SqlClient.SqlCommand
   Try
    ' Field_ and Value_ are paired by position, so the two arrays must keep the same order.
    Dim Field_() As Object = {   _
                               HardDiskPath_Default_For_GN_AppendixFolder, _ 
FolderSlashSeparated_Default_For_GN_AppendixFolder _  
                             }
    Dim Value_() As Object = {     _
    HardDiskPath_Default_For_GN_AppendixFolder_, _ 
FolderSlashSeparated_Default_For_GN_AppendixFolder_ _  
                             }
                             
    Com = SQL_Builder.Build_Update_Command(TableName_, Field_, Value_, "(RowID = @RowID)")
    Com.Connection = Connection_
    ' SqlCommand requires the pending transaction of Connection_ to be assigned here when one is
    ' open, otherwise ExecuteNonQuery throws.
    Com.Transaction = Transaction_
    Com.Parameters.AddWithValue("@RowID", RowID_)
    '------------------------------------------------------------
    If Com.ExecuteNonQuery > 0 Then Success = True
   Catch Ex As SqlClient.SqlException
    With PublicVariables.Err_
     .ErrDesc = Ex.Message
     .ErrNumber = Err.Number & "/" & Ex.ErrorCode
     .ErrRutine = ClassFullName_ & "Update_HardDiskPath_Default_For_GN_AppendixFolder"
    End With
   Catch Ex As Exception
    With PublicVariables.Err_
     .ErrDesc = Err.Description
     .ErrNumber = Err.Number
     .ErrRutine = ClassFullName_ & "Update_HardDiskPath_Default_For_GN_AppendixFolder"
    End With
   Finally
    Com.Dispose()
   End Try
   Return Success
  End Function
  #End Region
  #Region "Get HardDiskPath_Default_For_GN_AppendixFolder"
 ''' <summary>
 ''' Reads one column for the given RowID. ExecuteScalar yields the first column of the first row,
 ''' and the result passes through Validating.GetStringValue with "" as the fallback. On any error
 ''' the failure is recorded and Result stays "".
 ''' </summary>
 Public Function Get_HardDiskPath_Default_For_GN_AppendixFolder(ByVal RowID_ As Int64) As String
 Dim Result As String = ""
 Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
 Dim Com As New SqlClient.SqlCommand
  Try
  Dim sqltxt as String = ""
   sqlTxt +=" SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
   sqlTxt += "SELECT A.HardDiskPath_Default_For_GN_AppendixFolder " & vbCrLf
   sqlTxt += "FROM GN_Fix_Systems A" & vbCrLf
   sqlTxt += "WHERE (A.RowID = @RowID)" & vbCrLf
   sqlTxt += "" & vbCrLf
      Cn.Open()
      Com.Connection = Cn 
      ' Timeout in seconds, far above the 30-second SqlCommand default.
      Com.CommandTimeout = 2000
      Com.CommandType = CommandType.Text
      Com.CommandText = sqlTxt
      Com.Parameters.AddWithValue("@RowID", RowID_)
      '----------------------------------------------------------
      Result = Validating.GetStringValue(Com.ExecuteScalar, "")

  Catch Ex As SqlClient.SqlException
    With PublicVariables.Err_
     .ErrDesc = Ex.Message
     .ErrNumber = Err.Number & "/" & Ex.ErrorCode
     .ErrRutine = ClassFullName_ & "Get_HardDiskPath_Default_For_GN_AppendixFolder"
    End With
  Catch Ex As Exception
    With PublicVariables.Err_
     .ErrDesc = Err.Description
     .ErrNumber = Err.Number
     .ErrRutine = ClassFullName_ & "Get_HardDiskPath_Default_For_GN_AppendixFolder"
    End With
  Finally
   Com = Nothing
   If Cn.State = ConnectionState.Open Then Cn.Close()
  End Try
  Return Result
 End Function
 #End Region
  #Region "Get FolderSlashSeparated_Default_For_GN_AppendixFolder"
 ''' <summary>
 ''' Same pattern as the hard-disk path getter, reading the slash-separated folder column instead;
 ''' errors leave the result as "".
 ''' </summary>
 Public Function Get_FolderSlashSeparated_Default_For_GN_AppendixFolder(ByVal RowID_ As Int64) As String
 Dim Result As String = ""
 Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
 Dim Com As New SqlClient.SqlCommand
  Try
  Dim sqltxt as String = ""
   sqlTxt +=" SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
   sqlTxt += "SELECT A.FolderSlashSeparated_Default_For_GN_AppendixFolder " & vbCrLf
   sqlTxt += "FROM GN_Fix_Systems A" & vbCrLf
   sqlTxt += "WHERE (A.RowID = @RowID)" & vbCrLf
   sqlTxt += "" & vbCrLf
      Cn.Open()
      Com.Connection = Cn 
      Com.CommandTimeout = 2000
      Com.CommandType = CommandType.Text
      Com.CommandText = sqlTxt
      Com.Parameters.AddWithValue("@RowID", RowID_)
      '----------------------------------------------------------
      Result = Validating.GetStringValue(Com.ExecuteScalar, "")

  Catch Ex As SqlClient.SqlException
    With PublicVariables.Err_
     .ErrDesc = Ex.Message
     .ErrNumber = Err.Number & "/" & Ex.ErrorCode
     .ErrRutine = ClassFullName_ & "Get_FolderSlashSeparated_Default_For_GN_AppendixFolder"
    End With
  Catch Ex As Exception
    With PublicVariables.Err_
     .ErrDesc = Err.Description
     .ErrNumber = Err.Number
     .ErrRutine = ClassFullName_ & "Get_FolderSlashSeparated_Default_For_GN_AppendixFolder"
    End With
  Finally
   Com = Nothing
   If Cn.State = ConnectionState.Open Then Cn.Close()
  End Try
  Return Result
 End Function
 #End Region
   ''' <summary>
   ''' Returns RowName for the RowID through the same scalar read. It returns "" when an error is
   ''' recorded in Err_, since errors are not rethrown.
   ''' </summary>
   Public Function Get_RowName(ByVal RowID_ As Int64) As String
  Dim Val As String = ""
  '---------------------------------------------
  Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
  Dim Com As New SqlClient.SqlCommand
  Try
  Dim sqltxt as String = ""
   sqlTxt +=" SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
   sqlTxt += "SELECT A.RowName " & vbCrLf
   sqlTxt += "FROM GN_Fix_Systems A" & vbCrLf
   sqlTxt += "WHERE (A.RowID = @RowID)" & vbCrLf
   sqlTxt += "" & vbCrLf
      Cn.Open()
      Com.Connection = Cn 
      Com.CommandTimeout = 2000
      Com.CommandType = CommandType.Text
      Com.CommandText = sqlTxt
      Com.Parameters.AddWithValue("@RowID", RowID_)
      '----------------------------------------------------------
      Val = Validating.GetStringValue(Com.ExecuteScalar, "")

  Catch Ex As SqlClient.SqlException
    With PublicVariables.Err_
     .ErrDesc = Ex.Message
     .ErrNumber = Err.Number & "/" & Ex.ErrorCode
     .ErrRutine = ClassFullName_ & "Get_RowName"
    End With
  Catch Ex As Exception
    With PublicVariables.Err_
     .ErrDesc = Err.Description
     .ErrNumber = Err.Number
     .ErrRutine = ClassFullName_ & "Get_RowName"
    End With
  Finally
   Com = Nothing
   If Cn.State = ConnectionState.Open Then Cn.Close()
  End Try
  Return Val
 End Function

 End Class

End Namespace
