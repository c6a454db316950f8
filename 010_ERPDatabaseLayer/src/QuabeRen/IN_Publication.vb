Option Explicit On

Imports System.Data.SqlClient
Imports WelmeviaLibrary.WelmeviaSQL.SQL_Builder
Imports ERP_Common
Imports ERP_Common.PublicVariables
Imports ERP_Common.Enums
Imports WelmeviaLibrary.WelmeviaValidation.Validating
Imports WelmeviaLibrary
Imports WelmeviaLibrary.Common.Common
Imports System.Data

Namespace QuabeRen
''' <summary>
''' Reads and writes rows of the IN_Publication table for the current company, using one constant
''' per column name so the SQL text and the builder arrays share the same spellings. Insert_,
''' Update_ and Delete_ run on the Connection and Transaction that the caller supplies through the
''' constructor or the properties. They report failure by returning False after filling the shared
''' Err_ object. The select, search and lookup methods open their own connection from CnString and
''' close it in Finally, and the methods that return a table record errors in Err_ and then rethrow
''' them. CanEdit and CanDelete call Select_By_RowID to confirm that a row still exists.
''' </summary>
Public Class IN_Publication
  ''' <summary>
  ''' Joined with the method name to fill Err_.ErrRutine in each catch block, so the recorded
  ''' routine reads as this prefix plus, for example, Insert_.
  ''' </summary>
  Const ClassFullName_ As String = "ERP_DatabaseLayer.QuameFen.IN_Publication."
  Public Const TableName_ As String = "IN_Publication"
  ''' <summary>
  ''' Column-name constants. Each one feeds both the SQL text built below and the field arrays
  ''' handed to the builders, so renaming one changes every query and must still match the real
  ''' column.
  ''' </summary>
  Public Const RowID As String = "RowID"
  Public Const GN_Company_ID As String = "GN_Company_ID"
  Public Const IN_PublicationType_ID As String = "IN_PublicationType_ID"
  Public Const IN_PublicationPeriod_ID As String = "IN_PublicationPeriod_ID"
  Public Const RowCode As String = "RowCode"
  Public Const RowName As String = "RowName"
  Public Const IsValid As String = "IsValid"
  Public Const IN_Fix_ScientificGrade_ID As String = "IN_Fix_ScientificGrade_ID"
  Public Const Concessionaire As String = "Concessionaire"
  Public Const DirectorInCharge As String = "DirectorInCharge"
  Public Const Editor As String = "Editor"
  Public Const Adress As String = "Adress"
  Public Const DedicatedWebSite As String = "DedicatedWebSite"
  Public Const Telephone As String = "Telephone"
  Public Const Fax As String = "Fax"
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
  ''' Read only by Insert_, Update_ and Delete_, which assign these to their commands as stored.
  ''' Both must be set through the constructor or the properties before those calls.
  ''' </summary>
  Private Transaction_ As SqlTransaction
  Private Connection_ As SqlConnection
  Public Property Transaction() As SqlTransaction
    Get
      Transaction = Transaction_
    End Get
    Set(ByVal Value As SqlTransaction)
      Transaction_ = Value
    End Set
  End Property
  Public Property Connection() As SqlConnection
    Get
      Connection = Connection_
    End Get
    Set(ByVal Value As SqlConnection)
      Connection_ = Value
    End Set
  End Property

  Public Sub New(ByVal _Transaction As SqlTransaction, _
                ByVal _Connection As SqlConnection)
    Transaction_ = _Transaction
    Connection_ = _Connection
  End Sub
  ''' <summary>
  ''' Leaves Transaction and Connection as Nothing. That is enough for the select, search and lookup
  ''' methods, which build their own connection from CnString.
  ''' </summary>
  Public Sub New()
  End Sub

  ''' <summary>
  ''' Adds one row for the session's company and user. Returns True only when ExecuteNonQuery
  ''' reports at least one affected row. Any exception is swallowed after Err_ is filled, so a False
  ''' result means failure and Err_ holds the cause. RowUpdateVersion and the server date-time
  ''' columns are not written here.
  ''' </summary>
  Public Function Insert_(ByVal IN_PublicationType_ID_ As Object, _
                          ByVal IN_PublicationPeriod_ID_ As Object, _
                          ByVal IN_Fix_ScientificGrade_ID_ As Object, _
                          ByVal RowCode_ As String, _
                          ByVal RowName_ As String, _
                          ByVal Concessionaire_ As String, _
                          ByVal DirectorInCharge_ As String, _
                          ByVal Editor_ As String, _
                          ByVal Adress_ As String, _
                          ByVal DedicatedWebSite_ As String, _
                          ByVal Telephone_ As String, _
                          ByVal Fax_ As String, _
                          ByVal RowDesc_ As String, _
                          ByVal UniqueIdentifierValue_ As String) As Boolean
    Insert_ = False
    Dim Cmd As New SqlCommand
    Try
      ' -1 means no selection. For example, a type ID of -1 is replaced by DBNull so the column is
      ' stored as NULL, while 7 passes through unchanged. The parameters are Object so they can
      ' hold DBNull.
      If (IN_PublicationType_ID_ = -1) Then IN_PublicationType_ID_ = System.DBNull.Value
      If (IN_PublicationPeriod_ID_ = -1) Then IN_PublicationPeriod_ID_ = System.DBNull.Value
      If (IN_Fix_ScientificGrade_ID_ = -1) Then IN_Fix_ScientificGrade_ID_ = System.DBNull.Value

      ' The company and the inserting user come from the session objects CurrentCompanyInfo_ and
      ' CurrentUserInfo_ rather than from the caller. The date and time strings come from
      ' FarsiDate.strFarsiDate and MyFormatTime.
      Dim GN_Company_ID_ As Int32 = CInt(CurrentCompanyInfo_.RowID)
      Dim InsertedBy_ As Integer = CInt(CurrentUserInfo_.RowID)
      Dim FDateInsert_ As String = FarsiDate.strFarsiDate
      Dim FTimeInsert_ As String = MyFormatTime()

      ' Fields and Values are matched by position, so the Nth column name receives the Nth value.
      ' Adding a column means inserting its name and its value at the same index in both arrays.
      Dim Fields() As Object = New Object() { _
                  GN_Company_ID, _
                  IN_PublicationType_ID, _
                  IN_PublicationPeriod_ID, _
                  RowCode, _
                  RowName, _
                  IN_Fix_ScientificGrade_ID, _
                  Concessionaire, _
                  DirectorInCharge, _
                  Editor, _
                  Adress, _
                  DedicatedWebSite, _
                  Telephone, _
                  Fax, _
                  RowDesc, _
                  InsertedBy, _
                  FDateInsert, _
                  FTimeInsert, _
                  UniqueIdentifierValue}
      Dim Values() As Object = New Object() { _
                  GN_Company_ID_, _
                  IN_PublicationType_ID_, _
                  IN_PublicationPeriod_ID_, _
                  RowCode_, _
                  RowName_, _
                  IN_Fix_ScientificGrade_ID_, _
                  Concessionaire_, _
                  DirectorInCharge_, _
                  Editor_, _
                  Adress_, _
                  DedicatedWebSite_, _
                  Telephone_, _
                  Fax_, _
                  RowDesc_, _
                  InsertedBy_, _
                  FDateInsert_, _
                  FTimeInsert_, _
                  UniqueIdentifierValue_}

      ' Cmd now refers to the command returned by the builder, and that command is the one
      ' disposed in Finally.
      Cmd = Build_Insert_Command(TableName_, Fields, Values)
      Cmd.Connection = Connection_
      Cmd.Transaction = Transaction_
      If Cmd.ExecuteNonQuery > 0 Then Insert_ = True

    Catch ex As SqlException
      With Err_
        .ErrDesc = ex.Message
        ' ErrNumber is text joining the VB Err.Number and the SqlException ErrorCode with a slash.
        .ErrNumber = Err.Number & "/" & ex.ErrorCode
        .ErrRutine = ClassFullName_ & "Insert_"
      End With
    Catch ex As Exception
      With Err_
        .ErrDesc = Err.Description
        .ErrNumber = Err.Number
        .ErrRutine = ClassFullName_ & "Insert_"
      End With
    Finally
      Cmd.Dispose()
    End Try
  End Function

  ''' <summary>
  ''' Overwrites the editable columns of the row whose RowID equals RowID_ and stamps the updating
  ''' user, date, time, server time and version. GN_Company_ID and the insert columns are left
  ''' untouched. Returns True only when a row was affected, so an unknown RowID gives False with no
  ''' new error in Err_.
  ''' </summary>
  Public Function Update_(ByVal RowID_ As Int64, _
                          ByVal IN_PublicationType_ID_ As Object, _
                          ByVal IN_PublicationPeriod_ID_ As Object, _
                          ByVal IN_Fix_ScientificGrade_ID_ As Object, _
                          ByVal RowCode_ As String, _
                          ByVal RowName_ As String, _
                          ByVal Concessionaire_ As String, _
                          ByVal DirectorInCharge_ As String, _
                          ByVal Editor_ As String, _
                          ByVal Adress_ As String, _
                          ByVal DedicatedWebSite_ As String, _
                          ByVal Telephone_ As String, _
                          ByVal Fax_ As String, _
                          ByVal RowDesc_ As String, _
                          ByVal IsActive_ As Boolean) As Boolean
    Update_ = False
    Dim Cmd As New SqlCommand
    Try

      If (IN_PublicationType_ID_ = -1) Then IN_PublicationType_ID_ = System.DBNull.Value
      If (IN_PublicationPeriod_ID_ = -1) Then IN_PublicationPeriod_ID_ = System.DBNull.Value
      If (IN_Fix_ScientificGrade_ID_ = -1) Then IN_Fix_ScientificGrade_ID_ = System.DBNull.Value

      Dim UpdatedBy_ As Integer = CInt(CurrentUserInfo_.RowID)
      Dim FDateUpdate_ As String = FarsiDate.strFarsiDate
      Dim FTimeUpdate_ As String = MyFormatTime()
      ' These two values are strings that start with the <<Sql_Keyword>> marker, followed by
      ' GETDATE() and (RowUpdateVersion + 1). They are passed to Build_Update_Command like the
      ' other values, and that builder decides how the marker is treated.
      Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
      Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

      ' As in Insert_, each name here pairs by index with the entry at the same position in Values
      ' below.
      Dim Fields() As Object = New Object() { _
                  IsActive, _
                  IN_PublicationType_ID, _
                  IN_PublicationPeriod_ID, _
                  RowCode, _
                  RowName, _
                  IN_Fix_ScientificGrade_ID, _
                  Concessionaire, _
                  DirectorInCharge, _
                  Editor, _
                  Adress, _
                  DedicatedWebSite, _
                  Telephone, _
                  Fax, _
                  RowDesc, _
                  UpdatedBy, _
                  FDateUpdate, _
                  FTimeUpdate, _
                  UpdateServerDateTime, _
                  RowUpdateVersion}
      Dim Values() As Object = New Object() { _
                  IsActive_, _
                  IN_PublicationType_ID_, _
                  IN_PublicationPeriod_ID_, _
                  RowCode_, _
                  RowName_, _
                  IN_Fix_ScientificGrade_ID_, _
                  Concessionaire_, _
                  DirectorInCharge_, _
                  Editor_, _
                  Adress_, _
                  DedicatedWebSite_, _
                  Telephone_, _
                  Fax_, _
                  RowDesc_, _
                  UpdatedBy_, _
                  FDateUpdate_, _
                  FTimeUpdate_, _
                  UpdateServerDateTime_, _
                  RowUpdateVersion_}

      ' The where text refers to @RowID, so the parameter added after the build must keep exactly
      ' that name.
      Cmd = Build_Update_Command(TableName_, Fields, Values, "(" & RowID & " = @" & RowID & ")")
      Cmd.Connection = Connection_
      Cmd.Transaction = Transaction_

      Cmd.Parameters.AddWithValue("@" & RowID, RowID_)

      If Cmd.ExecuteNonQuery > 0 Then Update_ = True

    Catch ex As SqlException
      With Err_
        .ErrDesc = ex.Message
        .ErrNumber = Err.Number & "/" & ex.ErrorCode
        .ErrRutine = ClassFullName_ & "Update_"
      End With
    Catch ex As Exception
      With Err_
        .ErrDesc = Err.Description
        .ErrNumber = Err.Number
        .ErrRutine = ClassFullName_ & "Update_"
      End With
    Finally
      Cmd.Dispose()
    End Try
  End Function

  ''' <summary>
  ''' Removes the row whose RowID equals RowID_, with the single RowID field and value pair given to
  ''' Build_Delete_Command as the condition. No company check is made. CanDelete can be called first
  ''' to confirm that the row exists.
  ''' </summary>
  Public Function Delete_(ByVal RowID_ As Int64) As Boolean
    Delete_ = False
    Dim Cmd As New SqlCommand
    Try
      Dim Fields() As Object = {RowID}
      Dim Values() As Object = {RowID_}
      Cmd = Build_Delete_Command(TableName_, Fields, Values)
      Cmd.Connection = Connection_
      Cmd.Transaction = Transaction_
      If Cmd.ExecuteNonQuery > 0 Then Delete_ = True
    Catch ex As SqlException
      With Err_
        .ErrDesc = ex.Message
        .ErrNumber = Err.Number & "/" & ex.ErrorCode
        .ErrRutine = ClassFullName_ & "Delete_"
      End With
    Catch ex As Exception
      With Err_
        .ErrDesc = Err.Description
        .ErrNumber = Err.Number
        .ErrRutine = ClassFullName_ & "Delete_"
      End With
    Finally
      Cmd.Dispose()
    End Try
  End Function

  ''' <summary>
  ''' Returns the row with the given RowID as a table, which is empty when nothing matches; no
  ''' company filter is applied. Errors are recorded in Err_ and rethrown, so the Return after
  ''' Finally is reached only on success.
  ''' </summary>
  Public Function Select_By_RowID(ByVal RowID_ As Int64) As DataTable
    Dim DS As New DataSet
    Dim DA As New SqlDataAdapter
    Dim CN As New SqlConnection(CnString)
    Dim CMD As New SqlCommand
    Try
      CN.Open()
      CMD = Build_SelectAll_Command(TableName_, RowID & " = @" & RowID)
      CMD.Connection = CN
      CMD.Parameters.AddWithValue("@" & RowID, RowID_)
      DA.SelectCommand = CMD
      DA.Fill(DS)
    Catch ex As SqlException
      With Err_
        .ErrDesc = ex.Message
        .ErrNumber = Err.Number & "/" & ex.ErrorCode
        .ErrRutine = ClassFullName_ & "Select_By_RowID"
      End With
      Throw
    Catch ex As Exception
      With Err_
        .ErrDesc = Err.Description
        .ErrNumber = Err.Number
        .ErrRutine = ClassFullName_ & "Select_By_RowID"
      End With
      Throw
    Finally
      CMD.Dispose()
      DA.Dispose()
      ' The state is checked because Open itself may have thrown, leaving the connection closed.
      If CN.State = ConnectionState.Open Then CN.Close()
    End Try
    Return DS.Tables(0)
  End Function

  ''' <summary>
  ''' Lists the company's publications with display names joined in as IN_PublicationPeriod_ID_N,
  ''' InsertedBy_N and UpdatedBy_N. The LEFT JOINs keep rows whose lookup IDs are NULL or point at
  ''' nothing, and leave the _N values NULL for those rows.
  ''' </summary>
  Public Function Select_All( _
          ByVal IsActive_ As Enums.IsActive, _
          ByVal Where_ As String) As DataTable
    Dim DS As New DataSet
    Dim DA As New SqlDataAdapter
    Dim CN As New SqlConnection(CnString)
    Dim CMD As New SqlCommand

    Try

      Dim _IsActiveCM As String = ""
      ' An IsActive_ value outside these three cases leaves the filter empty, which returns the
      ' same rows as All_Data.
      Select Case IsActive_
        Case Enums.IsActive.All_Data : _IsActiveCM = ""
        Case Enums.IsActive.OnlyActiveRows : _IsActiveCM = "and (A.IsActive=1)"
        Case Enums.IsActive.OnlyInActiveRows : _IsActiveCM = "and (A.IsActive=0)"
      End Select

      Dim CoreQuery As String = ""
      CoreQuery &= "SELECT A.*"
      CoreQuery &= vbCrLf & ",IPP.RowName AS " & IN_PublicationPeriod_ID & "_N"
      CoreQuery &= vbCrLf & ",U1.RowName AS " & InsertedBy & "_N"
      CoreQuery &= vbCrLf & ",U2.RowName AS " & UpdatedBy & "_N"
      CoreQuery &= vbCrLf & "FROM " & TableName_ & " A "
      CoreQuery &= vbCrLf & "LEFT JOIN IN_PublicationPeriod IPP ON A." & IN_PublicationPeriod_ID & " = IPP.RowID"
      CoreQuery &= vbCrLf & "LEFT JOIN SC_UserInfo U1 ON A." & InsertedBy & " = U1.RowID"
      CoreQuery &= vbCrLf & "LEFT JOIN SC_UserInfo U2 ON A." & UpdatedBy & " = U2.RowID"
      CoreQuery &= vbCrLf & "WHERE (1=1)"
      CoreQuery &= vbCrLf & "AND (A." & GN_Company_ID & " = @" & GN_Company_ID & ")"
      CoreQuery &= vbCrLf & _IsActiveCM

      Dim Query As String = ""
      ' The core query is wrapped as the derived table Q so that Where_ can also filter on the _N
      ' aliases. Where_ is appended raw after WHERE (1=1), so it must be empty or begin with AND
      ' or OR, for example AND InsertedBy_N LIKE N'%a%'. READ UNCOMMITTED lets the read proceed
      ' past other sessions' locks and see uncommitted rows.
      Query &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; "
      Query &= vbCrLf & "SELECT * FROM "
      Query &= vbCrLf & "(" & CoreQuery & ")Q"
      Query &= vbCrLf & "WHERE (1=1) "
      Query &= vbCrLf & Where_
      Query &= vbCrLf

      CN.Open()
      CMD.Connection = CN
      CMD.CommandType = CommandType.Text
      CMD.CommandText = Query
      ' The company ID comes from the session. The outer Where_ can only narrow Q, so other
      ' companies' rows cannot appear.
      CMD.Parameters.AddWithValue("@" & GN_Company_ID, CurrentCompanyInfo_.RowID)
      DA.SelectCommand = CMD
      DA.Fill(DS)

    Catch ex As SqlException
      With Err_
        .ErrDesc = ex.Message
        .ErrNumber = Err.Number & "/" & ex.ErrorCode
        .ErrRutine = ClassFullName_ & "Select_All"
      End With
      Throw
    Catch ex As Exception
      With Err_
        .ErrDesc = Err.Description
        .ErrNumber = Err.Number
        .ErrRutine = ClassFullName_ & "Select_All"
      End With
      Throw
    Finally
      CMD.Dispose()
      DA.Dispose()
      If CN.State = ConnectionState.Open Then CN.Close()
    End Try
    Return DS.Tables(0)
  End Function

  ''' <summary>
  ''' Builds the same query shape as Select_All, narrowed by optional criteria. Each of the five
  ''' text arguments adds a condition only when it is non-blank after Trim, and all added conditions
  ''' are ANDed together. None of the five may be Nothing, because Trim is called on each; the
  ''' resulting exception is recorded and rethrown.
  ''' </summary>
  Public Function Search_1(ByVal IsActive_ As Enums.IsActive, _
                         ByVal RowCode_ As String, _
                         ByVal RowName_ As String, _
                         ByVal Concessionaire_ As String, _
                         ByVal DirectorInCharge_ As String, _
                         ByVal IN_PublicationPeriod_ID_N_ As String, _
                         ByVal Where_ As String) As DataTable
    Dim DS As New DataSet
    Dim DA As New SqlDataAdapter
    Dim CN As New SqlConnection(CnString)
    Dim cmd As New SqlCommand

    Try

      Dim _IsActiveCM As String = ""
      Select Case IsActive_
        Case Enums.IsActive.All_Data : _IsActiveCM = ""
        Case Enums.IsActive.OnlyActiveRows : _IsActiveCM = "and (A.IsActive=1)"
        Case Enums.IsActive.OnlyInActiveRows : _IsActiveCM = "and (A.IsActive=0)"
      End Select

      Dim CoreQuery As String = ""
      ' TOP(99999) caps the result and is what allows the ORDER BY below inside the derived table
      ' Q, which SQL Server rejects without TOP.
      CoreQuery &= "SELECT TOP(99999) A.*"
      CoreQuery &= vbCrLf & ",IPP.RowName AS " & IN_PublicationPeriod_ID & "_N"
      CoreQuery &= vbCrLf & ",U1.RowName AS " & InsertedBy & "_N"
      CoreQuery &= vbCrLf & ",U2.RowName AS " & UpdatedBy & "_N"
      CoreQuery &= vbCrLf & "FROM " & TableName_ & " A "
      CoreQuery &= vbCrLf & "LEFT JOIN IN_PublicationPeriod IPP ON A." & IN_PublicationPeriod_ID & " = IPP.RowID"
      CoreQuery &= vbCrLf & "LEFT JOIN SC_UserInfo U1 ON A." & InsertedBy & " = U1.RowID"
      CoreQuery &= vbCrLf & "LEFT JOIN SC_UserInfo U2 ON A." & UpdatedBy & " = U2.RowID"
      CoreQuery &= vbCrLf & "WHERE (1=1)"
      CoreQuery &= vbCrLf & "AND (A." & GN_Company_ID & " = @" & GN_Company_ID & ")"
      CoreQuery &= vbCrLf & _IsActiveCM

      ' RowCode must match exactly, while the name-like fields below use substring LIKE matching.
      If RowCode_.Trim.Length > 0 Then _
        CoreQuery &= vbCrLf & "AND (A." & RowCode & " = @" & RowCode & ")"

      ' Each text field is matched three ways: the raw text, its GetFarsi form and its GetArabic
      ' form, and any one of them matching is enough. For an input of abc, each of the three
      ' values is wrapped as N'%' + value + '%'.
      If RowName_.Trim.Length > 0 Then _
        CoreQuery &= vbCrLf & "AND ((A." & RowName & " LIKE N'%' + @" & RowName & " + '%')" & _
                               vbCrLf & "OR (A." & RowName & " LIKE N'%' + @" & RowName & "_Farsi + '%')" & _
                               vbCrLf & "OR (A." & RowName & " LIKE N'%' + @" & RowName & "_Arabic + '%'))"

      If Concessionaire_.Trim.Length > 0 Then _
        CoreQuery &= vbCrLf & "AND ((A." & Concessionaire & " LIKE N'%' + @" & Concessionaire & " + '%')" & _
                               vbCrLf & "OR (A." & Concessionaire & " LIKE N'%' + @" & Concessionaire & "_Farsi + '%')" & _
                               vbCrLf & "OR (A." & Concessionaire & " LIKE N'%' + @" & Concessionaire & "_Arabic + '%'))"

      If DirectorInCharge_.Trim.Length > 0 Then _
        CoreQuery &= vbCrLf & "AND ((A." & DirectorInCharge & " LIKE N'%' + @" & DirectorInCharge & " + '%')" & _
                               vbCrLf & "OR (A." & DirectorInCharge & " LIKE N'%' + @" & DirectorInCharge & "_Farsi + '%')" & _
                               vbCrLf & "OR (A." & DirectorInCharge & " LIKE N'%' + @" & DirectorInCharge & "_Arabic + '%'))"

      ' This filter is on the joined period name IPP.RowName, not on the stored period ID.
      If IN_PublicationPeriod_ID_N_.Trim.Length > 0 Then _
      CoreQuery &= vbCrLf & "AND ((IPP.RowName LIKE N'%' + @" & IN_PublicationPeriod_ID & "_N + '%')" & _
                             vbCrLf & "OR (IPP.RowName LIKE N'%' + @" & IN_PublicationPeriod_ID & "_N_Farsi + '%')" & _
                             vbCrLf & "OR (IPP.RowName LIKE N'%' + @" & IN_PublicationPeriod_ID & "_N_Arabic + '%'))"

      CoreQuery &= vbCrLf & "ORDER BY A." & RowCode & " ASC "
      CoreQuery &= vbCrLf

      Dim Query As String = ""
      Query &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; "
      Query &= vbCrLf & "SELECT * FROM "
      Query &= vbCrLf & "(" & CoreQuery & ")Q"
      Query &= vbCrLf & "WHERE (1=1) "
      Query &= vbCrLf & Where_
      Query &= vbCrLf

      CN.Open()
      cmd.Connection = CN
      cmd.CommandType = CommandType.Text
      cmd.CommandText = Query
      ' All parameters are added whichever criteria were used, and SQL Server ignores the ones the
      ' text does not reference. Their names must match the @ names built above exactly, including
      ' the _N, _Farsi and _Arabic suffixes.
      With cmd
        .Parameters.AddWithValue("@" & GN_Company_ID, CurrentCompanyInfo_.RowID)
        .Parameters.AddWithValue("@" & RowCode, RowCode_)
        .Parameters.AddWithValue("@" & RowName, RowName_)
        .Parameters.AddWithValue("@" & RowName & "_Farsi", WelmeviaLibrary.WelmeviaValidation.Validating.GetFarsi(RowName_))
        .Parameters.AddWithValue("@" & RowName & "_Arabic", WelmeviaLibrary.WelmeviaValidation.Validating.GetArabic(RowName_))
        .Parameters.AddWithValue("@" & Concessionaire, Concessionaire_)
        .Parameters.AddWithValue("@" & Concessionaire & "_Farsi", WelmeviaLibrary.WelmeviaValidation.Validating.GetFarsi(Concessionaire_))
        .Parameters.AddWithValue("@" & Concessionaire & "_Arabic", WelmeviaLibrary.WelmeviaValidation.Validating.GetArabic(Concessionaire_))
        .Parameters.AddWithValue("@" & DirectorInCharge, DirectorInCharge_)
        .Parameters.AddWithValue("@" & DirectorInCharge & "_Farsi", WelmeviaLibrary.WelmeviaValidation.Validating.GetFarsi(DirectorInCharge_))
        .Parameters.AddWithValue("@" & DirectorInCharge & "_Arabic", WelmeviaLibrary.WelmeviaValidation.Validating.GetArabic(DirectorInCharge_))
        .Parameters.AddWithValue("@" & IN_PublicationPeriod_ID & "_N", IN_PublicationPeriod_ID_N_)
        .Parameters.AddWithValue("@" & IN_PublicationPeriod_ID & "_N_Farsi", WelmeviaLibrary.WelmeviaValidation.Validating.GetFarsi(IN_PublicationPeriod_ID_N_))
        .Parameters.AddWithValue("@" & IN_PublicationPeriod_ID & "_N_Arabic", WelmeviaLibrary.WelmeviaValidation.Validating.GetArabic(IN_PublicationPeriod_ID_N_))
      End With
      DA.SelectCommand = cmd
      DA.Fill(DS)

    Catch ex As SqlException
      With Err_
        .ErrDesc = ex.Message
        .ErrNumber = Err.Number & "/" & ex.ErrorCode
        .ErrRutine = ClassFullName_ & "Search_1"
      End With
      Throw
    Catch ex As Exception
      With Err_
        .ErrDesc = Err.Description
        .ErrNumber = Err.Number
        .ErrRutine = ClassFullName_ & "Search_1"
      End With
      Throw
    Finally
      cmd.Dispose()
      DA.Dispose()
      If CN.State = ConnectionState.Open Then CN.Close()
    End Try
    Return DS.Tables(0)
  End Function

  ''' <summary>
  ''' Returns the period ID stored on one row, with no company filter. The result starts at -1 and
  ''' stays -1 when an exception is swallowed into Err_. The scalar, which may be empty or NULL,
  ''' goes to GetNumericValue with -1 as its second argument.
  ''' </summary>
  Public Function Get_IN_PublicationPeriod_ID(ByVal RowID_ As Int64) As Int64
    Get_IN_PublicationPeriod_ID = -1
    Dim CN As New SqlConnection(CnString)
    Dim Cmd As New SqlCommand
    Try
      Dim Query As String = ""
      Query &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
      Query &= "SELECT A." & IN_PublicationPeriod_ID & vbCrLf
      Query &= "FROM " & TableName_ & " A" & vbCrLf
      Query &= "WHERE (A.RowID = @" & RowID & ")" & vbCrLf
      Query &= vbCrLf

      CN.Open()
      Cmd.Connection = CN
      ' CommandTimeout is measured in seconds.
      Cmd.CommandTimeout = 2000
      Cmd.CommandType = CommandType.Text
      Cmd.CommandText = Query
      Cmd.Parameters.AddWithValue("@" & RowID, RowID_)
      Get_IN_PublicationPeriod_ID = CLng(GetNumericValue(Cmd.ExecuteScalar(), -1))
    Catch ex As SqlException
      With Err_
        .ErrDesc = ex.Message
        .ErrNumber = Err.Number & "/" & ex.ErrorCode
        .ErrRutine = ClassFullName_ & "Get_IN_PublicationPeriod_ID"
      End With
    Catch ex As Exception
      With Err_
        .ErrDesc = Err.Description
        .ErrNumber = Err.Number
        .ErrRutine = ClassFullName_ & "Get_IN_PublicationPeriod_ID"
      End With
    Finally
      Cmd = Nothing
      If CN.State = ConnectionState.Open Then CN.Close()
    End Try
  End Function

  ''' <summary>
  ''' Proposes the next numeric RowCode for the session's company by reading the largest digit-only
  ''' code and adding one. Returns an empty string when an exception is swallowed into Err_.
  ''' </summary>
  Public Function Get_New_RowCode() As String
    Get_New_RowCode = ""
    Dim CN As New SqlConnection(CnString)
    Dim Cmd As New SqlCommand
    Try
      Dim Query As String = ""
      Query &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
      ' ISNUMERIC accepts text such as 1e3 or -5, so the CASE keeps only all-digit codes and turns
      ' the rest into NULL, which MAX ignores. The BIGINT cast compares numerically: for the codes
      ' 2, 10, A5 and 1e3 the maximum is 10 and the result is 11, whereas a string MAX would pick
      ' 2. With no digit-only code, ISNULL yields 0 and the result is 1.
      Query &= "SELECT ISNULL(MAX(CAST(CASE WHEN V." & RowCode & " NOT LIKE '%[^0-9]%' THEN V." & RowCode & " END AS BIGINT)),0) + 1" & vbCrLf
      Query &= "FROM" & vbCrLf
      Query &= "(" & vbCrLf
      Query &= "SELECT A." & RowCode & vbCrLf
      Query &= "FROM " & TableName_ & " A" & vbCrLf
      Query &= "WHERE (ISNUMERIC(A." & RowCode & ") = 1)" & vbCrLf
      Query &= "AND (A." & GN_Company_ID & " = @" & GN_Company_ID & ")" & vbCrLf
      Query &= ")V" & vbCrLf
      Query &= vbCrLf

      CN.Open()
      Cmd.Connection = CN
      Cmd.CommandTimeout = 2000
      Cmd.CommandType = CommandType.Text
      Cmd.CommandText = Query
      Cmd.Parameters.AddWithValue("@" & GN_Company_ID, CurrentCompanyInfo_.RowID)
      ' The computed number is returned as text, with -1 given to GetNumericValue as its second
      ' argument.
      Get_New_RowCode = CStr(GetNumericValue(Cmd.ExecuteScalar(), -1))
    Catch ex As SqlException
      With Err_
        .ErrDesc = ex.Message
        .ErrNumber = Err.Number & "/" & ex.ErrorCode
        .ErrRutine = ClassFullName_ & "Get_New_RowCode"
      End With
    Catch ex As Exception
      With Err_
        .ErrDesc = Err.Description
        .ErrNumber = Err.Number
        .ErrRutine = ClassFullName_ & "Get_New_RowCode"
      End With
    Finally
      Cmd = Nothing
      If CN.State = ConnectionState.Open Then CN.Close()
    End Try
  End Function

  ''' <summary>
  ''' Err_ is cleared first so that a message from an earlier call is not shown. Returns True when
  ''' the row exists; otherwise a not-found description is put in Err_ and shown through MsgErr when
  ''' IsShowErrMsg_ is True. Exceptions from Select_By_RowID are rethrown there and pass through
  ''' this method.
  ''' </summary>
  Public Function CanEdit(ByVal RowID_ As Int64, ByVal IsShowErrMsg_ As Boolean) As Boolean
    CanEdit = False
    Err_.ClearErr()

    Dim Temp As DataTable
    Temp = Select_By_RowID(RowID_)
    If Temp.Rows.Count = 0 Then
      Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
      GoTo L_Exit
    End If

    CanEdit = True

L_Exit:
    If CanEdit = False And IsShowErrMsg_ = True Then Err_.MsgErr()
  End Function

  ''' <summary>
  ''' Performs the same check as CanEdit with the delete wording in the message; the row's existence
  ''' is the only condition tested.
  ''' </summary>
  Public Function CanDelete(ByVal RowID_ As Int64, ByVal IsShowErrMsg_ As Boolean) As Boolean
    CanDelete = False
    Err_.ClearErr()

    Dim Temp As DataTable
    Temp = Select_By_RowID(RowID_)
    If Temp.Rows.Count = 0 Then
      Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
      GoTo L_Exit
    End If

    CanDelete = True

L_Exit:
    If CanDelete = False And IsShowErrMsg_ = True Then Err_.MsgErr()
  End Function

End Class
End Namespace
