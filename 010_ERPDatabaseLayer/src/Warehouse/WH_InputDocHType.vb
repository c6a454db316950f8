Imports WelmeviaLibrary.Common.Common
Imports WelmeviaLibrary.WelmeviaSQL.SQL_Builder
Imports WelmeviaLibrary.WelmeviaValidation.Validating
Imports WelmeviaLibrary
Imports ERP_Common
Imports ERP_Common.Enums
Imports ERP_Common.PublicVariables
Imports System.Data.SqlClient

Namespace Warehouse
''' <summary>
''' Stores, changes and reads rows of the WH_InputDocHType table, always scoped to the company in
''' PublicVariables.CurrentCompanyInfo_ for inserts and the two filtered reads. Insert_, Update_ and
''' Delete_ run on the caller's Connection and Transaction, so these must be set, either through the
''' constructor or the properties, before any write. The select methods instead open their own
''' connection from CnString and close it in Finally. Every method catches its own errors, fills the
''' shared Err_ record with a message, a number and ClassFullName_ plus the method name, and reports
''' failure through its return value: False for the Boolean methods, Nothing for the DataTable
''' methods.
''' </summary>
Public Class WH_InputDocHType
    ''' <summary>
    ''' Prefix for Err_.ErrRutine, so an error names both this class and the failing method.
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Warehouse.WH_InputDocHType."
    ''' <summary>
    ''' Passed to the SQL builder helpers; Select_All and IsUnique_RowName write the table name
    ''' literally in their SQL text, so renaming the table means changing those too.
    ''' </summary>
    Public Const TableName_ As String = "WH_InputDocHType"
    Public Const RowID = _
          "RowID"
    Public Const GN_Company_ID = _
          "GN_Company_ID"
    Public Const RowName = _
          "RowName"
    Public Const IsActive = _
          "IsActive"
    Public Const RowDesc = _
          "RowDesc"
    Public Const InsertedBy = _
          "InsertedBy"
    Public Const UpdatedBy = _
          "UpdatedBy"
    Public Const FDateInsert = _
          "FDateInsert"
    Public Const FDateUpdate = _
          "FDateUpdate"
    Public Const FTimeInsert = _
          "FTimeInsert"
    Public Const FTimeUpdate = _
          "FTimeUpdate"
    Public Const InsertServerDateTime = _
          "InsertServerDateTime"
    Public Const UpdateServerDateTime = _
          "UpdateServerDateTime"
    Public Const RowUpdateVersion = _
          "RowUpdateVersion"
    Public Const UniqueIdentifierValue = _
          "UniqueIdentifierValue"

    ''' <summary>
    ''' Shared by the three write methods; the select methods never use these two fields.
    ''' </summary>
    Private Transaction_ As SqlTransaction
    Private Connection_ As SqlConnection
    Public Property Transaction() As SqlTransaction
        Get
            Return Transaction_
        End Get
        Set(ByVal _Transaction As SqlTransaction)
            Transaction_ = _Transaction
        End Set
    End Property
    Public Property Connection() As SqlConnection
        Get
            Return Connection_
        End Get
        Set(ByVal _Connection As SqlConnection)
            Connection_ = _Connection
        End Set
    End Property
    Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub
    ''' <summary>
    ''' Leaves Transaction_ and Connection_ as Nothing; a write made before setting them fails
    ''' inside ExecuteNonQuery, is caught, and returns False.
    ''' </summary>
    Public Sub New()

    End Sub
    ''' <summary>
    ''' Returns True only after ExecuteNonQuery succeeds; the company and the inserting user come
    ''' from the current session, not from the arguments.
    ''' </summary>
    Public Function Insert_(ByVal RowName_ As String, _
                            ByVal RowDesc_ As String, _
                            ByVal UniqueIdentifierValue_ As String) As Boolean
        Insert_ = False
        Dim cmd_ As New SqlCommand
        Try

            Dim CurrentCompanyID_ As Integer = PublicVariables.CurrentCompanyInfo_.RowID
            Dim CurrentUserID_ As Integer = PublicVariables.CurrentUserInfo_.RowID
            Dim FDateInsert_ = FarsiDate.strFarsiDate
            Dim FTimeInsert_ = MyFormatTime()

            ' ColumnArr_ and ValueArr_ are parallel: the value at each index is written to the
            ' column at the same index, so any added column needs its value at the same position.
            Dim ColumnArr_() As Object = {GN_Company_ID, RowName, RowDesc, UniqueIdentifierValue, InsertedBy, FDateInsert, FTimeInsert}
            Dim ValueArr_() As Object = {CurrentCompanyID_, RowName_, RowDesc_, UniqueIdentifierValue_, CurrentUserID_, FDateInsert_, FTimeInsert_}

            cmd_ = Build_Insert_Command(TableName_, ColumnArr_, ValueArr_)

            cmd_.Connection = Connection_
            cmd_.Transaction = Transaction_
            ' Writes wait up to 300 seconds, while the selects below allow 2000.
            cmd_.CommandTimeout = 300

            cmd_.ExecuteNonQuery()

            Insert_ = True
            Exit Function

        Catch sqlException As SqlException
            With Err_
                .ErrDesc = sqlException.Message
                .ErrNumber = Err.Number & "/" & sqlException.ErrorCode
                .ErrRutine = ClassFullName_ & "Insert_"
            End With
            Exit Function
        Catch exp As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Insert_"
            End With
            Exit Function
        Finally
            ' Disposes whichever command cmd_ refers to when the Try ends, whether it returned or
            ' failed.
            cmd_.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Updates the row matched by RowID_ alone, with no company filter; it still returns True when
    ''' no row matches, since the affected row count is not checked.
    ''' </summary>
    Public Function Update_(ByVal RowID_ As Long, _
                            ByVal RowName_ As String, _
                            ByVal RowDesc_ As String, _
                            ByVal IsActive_ As Boolean) As Boolean
        Update_ = False
        Dim cmd_ As New SqlCommand
        Try

            Dim CurrentUserID_ As Integer = PublicVariables.CurrentUserInfo_.RowID
            Dim FDateUpdate_ = FarsiDate.strFarsiDate
            Dim FTimeUpdate_ = MyFormatTime()

            ' These two values start with the <<Sql_Keyword>> marker rather than holding plain
            ' data, and are handed to Build_Update_Command in the same column and value positions
            ' as the rest.
            Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
            ' Each successful update raises RowUpdateVersion by one, so a row at version 3 moves
            ' to version 4.
            Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

            Dim ColumnArr_() As Object = {RowName, _
                                          IsActive, _
                                          RowDesc, _
                                          UpdatedBy, _
                                          FDateUpdate, _
                                          FTimeUpdate, _
                                          UpdateServerDateTime, _
                                          RowUpdateVersion}
            Dim ValueArr_() As Object = {RowName_, _
                                         IsActive_, _
                                         RowDesc_, _
                                         CurrentUserID_, _
                                         FDateUpdate_, _
                                         FTimeUpdate_, _
                                         UpdateServerDateTime_, _
                                         RowUpdateVersion_}

            ' The where text holds the literal placeholder @RowID, so the matching parameter must
            ' be added to the built command before it runs.
            cmd_ = Build_Update_Command(TableName_, ColumnArr_, ValueArr_, "(RowID = @RowID)")

            cmd_.Connection = Connection_
            cmd_.Transaction = Transaction_
            cmd_.CommandTimeout = 300

            cmd_.Parameters.AddWithValue("@RowID", RowID_)
            cmd_.ExecuteNonQuery()

            Update_ = True
            Exit Function

        Catch sqlException As SqlException
            With Err_
                .ErrDesc = sqlException.Message
                .ErrNumber = Err.Number & "/" & sqlException.ErrorCode
                .ErrRutine = ClassFullName_ & "Update_"
            End With
            Exit Function
        Catch exp As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Update_"
            End With
            Exit Function
        Finally
            cmd_.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Builds its key from the single RowID column and value; unlike Update_, no parameter is added
    ''' here, so the builder gets the value directly.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Long) As Boolean
        Delete_ = False
        Dim cmd_ As New SqlCommand
        Try

            Dim ColumnArr_() As Object = {RowID}
            Dim ValueArr_() As Object = {RowID_}

            cmd_ = Build_Delete_Command(TableName_, ColumnArr_, ValueArr_)

            cmd_.Connection = Connection_
            cmd_.Transaction = Transaction_
            cmd_.CommandTimeout = 300

            cmd_.ExecuteNonQuery()

            Delete_ = True
            Exit Function

        Catch sqlException As SqlException
            With Err_
                .ErrDesc = sqlException.Message
                .ErrNumber = Err.Number & "/" & sqlException.ErrorCode
                .ErrRutine = ClassFullName_ & "Delete_"
            End With
            Exit Function
        Catch exp As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Delete_"
            End With
            Exit Function
        Finally
            cmd_.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Reads one row by RowID without a company filter and returns the first table filled; when no
    ''' row matches, the table is empty rather than Nothing.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable
        Dim DtSet As New DataSet
        Dim SelectDA As New SqlDataAdapter
        Dim SelectCnString As New SqlConnection(CnString)
        Dim SelectCommand As New SqlCommand
        Try

            SelectCnString.Open()

            ' The filter text becomes "RowID = @RowID", and the parameter added below uses the
            ' same name.
            SelectCommand = Build_SelectAll_Command(TableName_, RowID & " = @" & RowID)
            SelectCommand.Connection = SelectCnString
            SelectCommand.CommandTimeout = 2000

            SelectCommand.Parameters.AddWithValue("@" & RowID, RowID_)
            SelectDA.SelectCommand = SelectCommand
            SelectDA.Fill(DtSet)

            Return DtSet.Tables(0)

        Catch sqlException As SqlException
            With Err_
                .ErrDesc = sqlException.Message
                .ErrNumber = Err.Number & "/" & sqlException.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
            Exit Function
        Catch exp As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
            Exit Function
        Finally
            SelectCommand.Dispose()
            SelectDA.Dispose()
            If SelectCnString.State = ConnectionState.Open Then SelectCnString.Close()
        End Try
    End Function
    ''' <summary>
    ''' Returns the company's rows plus the names of the inserting and updating users. It wraps the
    ''' base query as Q so that Where_ and SortFileds_ can use any output column, including the
    ''' aliases InsertedBy_N and UpdatedBy_N.
    ''' </summary>
    Public Function Select_All(ByVal IsActive_ As ERP_Common.Enums.IsActive, _
                               ByVal Where_ As String, _
                               ByVal SortFileds_ As String) As DataTable
        Dim DtSet As New DataSet
        Dim SelectDA As New SqlDataAdapter
        Dim SelectCnString As New SqlConnection(CnString)
        Dim SelectCommand As New SqlCommand
        Try

            Dim IsActiveFilter_ = ""
            ' An IsActive value other than these three leaves the filter empty, which matches rows
            ' of every status.
            Select Case IsActive_
                Case ERP_Common.Enums.IsActive.All
                    IsActiveFilter_ = ""
                Case ERP_Common.Enums.IsActive.Active
                    IsActiveFilter_ = "and (A.IsActive=1)"
                Case ERP_Common.Enums.IsActive.UnActive
                    IsActiveFilter_ = "and (A.IsActive=0)"
            End Select

            Dim Sql As String = ""
            Sql &= "SELECT A.*" & vbNewLine
            Sql &= ",U1.RowName AS InsertedBy_N" & vbNewLine
            Sql &= ",U2.RowName AS UpdatedBy_N" & vbNewLine
            Sql &= "FROM WH_InputDocHType A " & vbNewLine
            ' LEFT JOIN keeps rows whose InsertedBy or UpdatedBy has no user, with a NULL name in
            ' that case.
            Sql &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbNewLine
            Sql &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbNewLine
            Sql &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            Sql &= IsActiveFilter_ & vbNewLine

            Dim cmdText As String = ""
            ' Reads uncommitted data, so the result can include rows that another transaction,
            ' such as one open on Transaction_, has written but not yet committed.
            cmdText &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            cmdText &= "SELECT * FROM " & vbNewLine
            cmdText &= "(" & Sql & ")Q" & vbNewLine
            cmdText &= "WHERE (1=1) " & vbNewLine
            ' Appended directly after WHERE (1=1), so Where_ must be empty or start with a
            ' connector, for example "AND RowName LIKE N'a%'".
            cmdText &= Where_ & vbNewLine
            ' An empty or blank SortFileds_ gives no ORDER BY; a Nothing value throws on Trim,
            ' which is caught and makes the method return Nothing.
            If SortFileds_.Trim.Length > 0 Then
                cmdText &= "ORDER BY " & SortFileds_ & vbNewLine
            End If
            cmdText &= vbNewLine

            SelectCnString.Open()

            SelectCommand.Connection = SelectCnString
            SelectCommand.CommandTimeout = 2000
            SelectCommand.CommandType = CommandType.Text
            SelectCommand.CommandText = cmdText

            SelectCommand.Parameters.AddWithValue("@" & GN_Company_ID, CurrentCompanyInfo_.RowID)
            SelectDA.SelectCommand = SelectCommand
            SelectDA.Fill(DtSet)

            Return DtSet.Tables(0)

        Catch sqlException As SqlException
            With Err_
                .ErrDesc = sqlException.Message
                .ErrNumber = Err.Number & "/" & sqlException.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_All"
            End With
            Exit Function
        Catch exp As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_All"
            End With
            Exit Function
        Finally
            SelectCommand.Dispose()
            SelectDA.Dispose()
            If SelectCnString.State = ConnectionState.Open Then SelectCnString.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns True when no other row in the current company has this name. For an edit, pass the
    ''' row's own RowID_ so the row does not match itself; any ID that matches no row checks the
    ''' whole company.
    ''' </summary>
    Public Function IsUnique_RowName(ByVal RowName_ As String, _
                                       ByVal RowID_ As Long) As Boolean
        IsUnique_RowName = False
        Dim SelectCnString As New SqlConnection(CnString)
        Dim SelectCommand As New SqlCommand
        Try

            Dim Sql_ As String = ""
            Sql_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            Sql_ &= "SELECT COUNT(*) " & vbNewLine
            Sql_ &= "FROM WH_InputDocHType A" & vbNewLine
            Sql_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            ' A name matches in any of three forms: as given, as returned by GetFarsi, or as
            ' returned by GetArabic, so names differing only in those forms count as duplicates.
            Sql_ &= "AND ((A.RowName = @RowName)" & vbNewLine
            Sql_ &= "OR (A.RowName = @RowName_Farsi)" & vbNewLine
            Sql_ &= "OR (A.RowName = @RowName_Arabic))" & vbNewLine
            Sql_ &= "AND (A.RowID <> @RowID)" & vbNewLine
            Sql_ &= "" & vbNewLine

            SelectCnString.Open()

            SelectCommand.Connection = SelectCnString
            SelectCommand.CommandTimeout = 2000
            SelectCommand.CommandType = CommandType.Text
            SelectCommand.CommandText = Sql_

            With SelectCommand
                .Parameters.AddWithValue("@" & GN_Company_ID, CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@" & RowName, RowName_)
                .Parameters.AddWithValue("@" & RowName & "_Farsi", GetFarsi(RowName_))
                .Parameters.AddWithValue("@" & RowName & "_Arabic", GetArabic(RowName_))

                .Parameters.AddWithValue("@RowID", RowID_)

                ' The count goes through GetNumericValue with default 0D. For example, a count of
                ' 1 gives False and a count of 0 gives True.
                If CType(GetNumericValue(SelectCommand.ExecuteScalar, 0D), Long) = 0 Then
                    IsUnique_RowName = True
                Else
                    IsUnique_RowName = False
                End If

            End With

            Exit Function
        Catch sqlException As SqlException
            With Err_
                .ErrDesc = sqlException.Message
                .ErrNumber = Err.Number & "/" & sqlException.ErrorCode
                .ErrRutine = ClassFullName_ & "IsUnique_RowName"
            End With
            Exit Function
        Catch exp As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "IsUnique_RowName"
            End With
            Exit Function
        Finally
            ' Unlike the other selects, the command is not disposed here; only its reference is
            ' cleared before the connection is closed.
            SelectCommand = Nothing
            If SelectCnString.State = ConnectionState.Open Then SelectCnString.Close()
        End Try
    End Function

End Class
End Namespace
