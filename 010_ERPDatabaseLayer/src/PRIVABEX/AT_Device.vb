Imports WelmeviaLibrary
Imports ERP_Common

Namespace PRIVABEX
Public Class AT_Device

    ''' <summary>
    ''' Prefix for the routine name written into PublicVariables.Err_.ErrRutine, so each logged
    ''' error shows this class plus the method name appended in its catch block.
    ''' </summary>
    Const ClassFullName_ As String = "ERP_DatabaseLayer.PRIVABEX.AT_Device."
    ''' <summary>
    ''' Passed to the WelmeviaSQL builders, while the hand-written SQL in the read methods spells
    ''' the table name out literally, so a table rename must change both places.
    ''' </summary>
    Public Const TableName_ As String = "AT_Device"
    ''' <summary>
    ''' Column-name constants used to fill the Col arrays of Insert_, Update_ and Delete_; each must
    ''' match a real column of the table.
    ''' </summary>
    Public Const RowID = "RowID"
    Public Const GN_Company_ID = "GN_Company_ID"
    Public Const RowCode = "RowCode"
    Public Const RowName = "RowName"
    Public Const StandardNumber = "StandardNumber"
    Public Const IsActive = "IsActive"

    Public Const RowDesc = "RowDesc"

    Public Const InsertedBy = "InsertedBy"
    Public Const UpdatedBy = "UpdatedBy"
    Public Const FDateInsert = "FDateInsert"
    Public Const FDateUpdate = "FDateUpdate"
    Public Const FTimeInsert = "FTimeInsert"
    Public Const FTimeUpdate = "FTimeUpdate"
    Public Const InsertServerDateTime = "InsertServerDateTime"
    Public Const UpdateServerDateTime = "UpdateServerDateTime"
    Public Const RowUpdateVersion = "RowUpdateVersion"
    Public Const UniqueIdentifierValue = "UniqueIdentifierValue"

    ''' <summary>
    ''' Used only by Insert_, Update_ and Delete_; every read method opens its own connection from
    ''' PublicVariables.CnString instead.
    ''' </summary>
    Private Transaction_ As SqlClient.SqlTransaction
    Private Connection_ As SqlClient.SqlConnection

    Public Property Transaction() As SqlClient.SqlTransaction
        Get
            Return Transaction_
        End Get
        Set(ByVal value As SqlClient.SqlTransaction)
            Transaction_ = value
        End Set
    End Property

    Public Property Connection() As SqlClient.SqlConnection
        Get
            Return Connection_
        End Get
        Set(ByVal value As SqlClient.SqlConnection)
            Connection_ = value
        End Set
    End Property

    ''' <summary>
    ''' Lets a caller run several writes on one connection and transaction; the connection should
    ''' already be open, because the write methods never open it.
    ''' </summary>
    Sub New(_Transaction As SqlClient.SqlTransaction, _Connection As SqlClient.SqlConnection)
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub

    ''' <summary>
    ''' With this constructor, Connection (and Transaction if needed) must be set through the
    ''' properties before calling Insert_, Update_ or Delete_, since ExecuteNonQuery needs an open
    ''' connection.
    ''' </summary>
    Sub New()
    End Sub

    ''' <summary>
    ''' Adds one row for the current company and user and returns True when ExecuteNonQuery finishes
    ''' without an exception; on any failure it records the error in PublicVariables.Err_ and
    ''' returns False instead of throwing. IsActive is not among the inserted columns.
    ''' </summary>
    Public Function Insert_(RowCode_ As String, RowName_ As String, StandardNumber_ As String, RowDesc_ As String, UniqueIdentifierValue_ As String) As Boolean

        Dim Result As Boolean = False
        Dim SqlCmd As New SqlClient.SqlCommand
        Try

            ' Company and user come from global session state, not from parameters, so the row is
            ' stamped with whoever is logged in when the call is made.
            Dim iCompanyID As Integer = PublicVariables.CurrentCompanyInfo_.RowID
            Dim iUserID As Integer = PublicVariables.CurrentUserInfo_.RowID
            Dim strtodays_date = FarsiDate.strFarsiDate
            Dim strtime = WelmeviaLibrary.Common.Common.MyFormatTime

            ' Col and Value are parallel arrays: the value at position i goes into the column at
            ' position i, so reordering one without the other writes data into the wrong columns.
            Dim Col() = {ERP_DatabaseLayer.PRIVABEX.AT_Device.GN_Company_ID, ERP_DatabaseLayer.PRIVABEX.AT_Device.RowCode, ERP_DatabaseLayer.PRIVABEX.AT_Device.RowName, ERP_DatabaseLayer.PRIVABEX.AT_Device.StandardNumber, ERP_DatabaseLayer.PRIVABEX.AT_Device.RowDesc, ERP_DatabaseLayer.PRIVABEX.AT_Device.InsertedBy, ERP_DatabaseLayer.PRIVABEX.AT_Device.FDateInsert, ERP_DatabaseLayer.PRIVABEX.AT_Device.FTimeInsert, ERP_DatabaseLayer.PRIVABEX.AT_Device.UniqueIdentifierValue}
            Dim Value() = {iCompanyID, RowCode_, RowName_, StandardNumber_, RowDesc_, iUserID, strtodays_date, strtime, UniqueIdentifierValue_}

            SqlCmd = WelmeviaSQL.SQL_Builder.Build_Insert_Command(ERP_DatabaseLayer.PRIVABEX.AT_Device.TableName_, Col, Value)
            SqlCmd.Connection = Connection_
            SqlCmd.Transaction = Transaction_
            ' The affected-row count is not checked here, unlike Update_ and Delete_.
            SqlCmd.ExecuteNonQuery()
            Result = True
        Catch ex As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Insert_"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Insert_"
            End With
        Finally
            SqlCmd.Dispose()
        End Try

        Return Result

    End Function

    ''' <summary>
    ''' Updates the row with the given RowID and returns True only when at least one row was
    ''' changed, so a RowID that no longer exists gives False with no error recorded. The WHERE
    ''' clause uses RowID alone, without a company filter.
    ''' </summary>
    Public Function Update_(RowID_ As Long, RowCode_ As String, RowName_ As String, StandardNumber_ As String, RowDesc_ As String, IsActive_ As Boolean) As Boolean

        Dim Result As Boolean = False
        Dim SqlCmd As New SqlClient.SqlCommand
        Try
            Dim iUserID As Integer = PublicVariables.CurrentUserInfo_.RowID
            Dim strtodays_date = FarsiDate.strFarsiDate
            Dim strtime = WelmeviaLibrary.Common.Common.MyFormatTime
            ' These two values carry a marker prefix in front of SQL expression text (GETDATE()
            ' and RowUpdateVersion + 1) rather than plain data; how the marker is handled lies in
            ' Build_Update_Command.
            Dim RowUpdateServerDateTime_Value = "<<Sql_Keyword>> GETDATE() "
            Dim RowUpdateVersion_Value = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

            Dim Col() = {ERP_DatabaseLayer.PRIVABEX.AT_Device.IsActive, ERP_DatabaseLayer.PRIVABEX.AT_Device.RowCode, ERP_DatabaseLayer.PRIVABEX.AT_Device.RowName, ERP_DatabaseLayer.PRIVABEX.AT_Device.StandardNumber, ERP_DatabaseLayer.PRIVABEX.AT_Device.RowDesc, ERP_DatabaseLayer.PRIVABEX.AT_Device.UpdatedBy, ERP_DatabaseLayer.PRIVABEX.AT_Device.FDateUpdate, ERP_DatabaseLayer.PRIVABEX.AT_Device.FTimeUpdate, ERP_DatabaseLayer.PRIVABEX.AT_Device.UpdateServerDateTime, ERP_DatabaseLayer.PRIVABEX.AT_Device.RowUpdateVersion}
            Dim Value() = {IsActive_, RowCode_, RowName_, StandardNumber_, RowDesc_, iUserID, strtodays_date, strtime, RowUpdateServerDateTime_Value, RowUpdateVersion_Value}

            ' The where text names @RowID, and that parameter is added to the returned command
            ' afterwards, so the name must stay the same in both places.
            SqlCmd = WelmeviaSQL.SQL_Builder.Build_Update_Command(ERP_DatabaseLayer.PRIVABEX.AT_Device.TableName_, Col, Value, "(RowID = @RowID)")
            SqlCmd.Connection = Connection_
            SqlCmd.Transaction = Transaction_
            SqlCmd.Parameters.AddWithValue("@RowID", RowID_)
            If SqlCmd.ExecuteNonQuery > 0 Then
                Result = True
            End If
        Catch ex As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Update_"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Update_"
            End With
        Finally
            SqlCmd.Dispose()
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Deletes by RowID only; the single column/value pair is handed to Build_Delete_Command, and
    ''' the result is True only if at least one row was removed.
    ''' </summary>
    Public Function Delete_(RowID_ As Long) As Boolean

        Dim Result As Boolean = False
        Dim SqlCmd As New SqlClient.SqlCommand
        Try

            Dim Col() = {ERP_DatabaseLayer.PRIVABEX.AT_Device.RowID}
            Dim Value() As Object = {RowID_}

            SqlCmd = WelmeviaSQL.SQL_Builder.Build_Delete_Command(ERP_DatabaseLayer.PRIVABEX.AT_Device.TableName_, Col, Value)
            SqlCmd.Connection = Connection_
            SqlCmd.Transaction = Transaction_
            If SqlCmd.ExecuteNonQuery > 0 Then
                Result = True
            End If
        Catch ex As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Delete_"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Delete_"
            End With
        Finally
            SqlCmd.Dispose()
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Returns all columns of the matching row as a DataTable with zero or one row. Unlike the
    ''' write methods, it records the error and then rethrows, so callers such as CanEdit and
    ''' CanDelete see database failures as exceptions.
    ''' </summary>
    Public Function Select_By_RowID(RowID_ As Long) As DataTable

        Dim DS As New DataSet
        Dim DA As New SqlClient.SqlDataAdapter
        ' A private connection means this read runs outside any transaction held in
        ' Connection_/Transaction_.
        Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim SqlCmd As New SqlClient.SqlCommand
        Try

            Cn.Open()
            Dim WhereStr = "RowID = @RowID"
            SqlCmd = WelmeviaSQL.SQL_Builder.Build_SelectAll_Command(ERP_DatabaseLayer.PRIVABEX.AT_Device.TableName_, WhereStr)
            SqlCmd.Connection = Cn
            SqlCmd.Parameters.AddWithValue("@RowID", RowID_)
            DA.SelectCommand = SqlCmd
            DA.Fill(DS)

        Catch ex As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
            Throw
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
            Throw
        Finally
            SqlCmd.Dispose()
            DA.Dispose()
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try

        ' After a successful Fill the DataSet holds one table even when no row matches, so
        ' Tables(0) then has Rows.Count = 0.
        Return DS.Tables(0)
    End Function

    ''' <summary>
    ''' Lists the current company's rows with the names of the inserting and updating users. The
    ''' inner query applies the company and active filters, and the outer SELECT over alias Q
    ''' applies Where_ and SortFileds_, so these may refer to Q's columns, including InsertedBy_N
    ''' and UpdatedBy_N.
    ''' </summary>
    Public Function Select_All(IsActive_ As Enums.IsActive, Where_ As String, SortFileds_ As String) As DataTable

        Dim DS As New DataSet
        Dim DA As New SqlClient.SqlDataAdapter
        Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim SqlCmd As New SqlClient.SqlCommand
        Try
            Dim IsActive_Qurey = ""
            ' An Enums.IsActive value outside these three cases leaves the filter empty, which
            ' behaves like All.
            Select Case IsActive_
                Case Enums.IsActive.All
                    IsActive_Qurey = ""
                Case Enums.IsActive.True
                    IsActive_Qurey = "and (A.IsActive=1)"
                Case Enums.IsActive.False
                    IsActive_Qurey = "and (A.IsActive=0)"
            End Select


            Dim SqlStr1 = ""
            SqlStr1 &= "SELECT A.*" & vbCrLf
            SqlStr1 &= ",U1.RowName AS InsertedBy_N" & vbCrLf
            SqlStr1 &= ",U2.RowName AS UpdatedBy_N" & vbCrLf
            SqlStr1 &= "FROM AT_Device A " & vbCrLf
            SqlStr1 &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
            SqlStr1 &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
            ' WHERE (1=1) lets every later condition start with AND, which is also why
            ' IsActive_Qurey begins with "and".
            SqlStr1 &= "WHERE (1=1)" & vbCrLf
            SqlStr1 &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SqlStr1 &= IsActive_Qurey & vbCrLf

            Dim SqlStr = ""
            ' READ UNCOMMITTED lets this read see rows other transactions have not committed yet,
            ' and it does not wait on their locks.
            SqlStr &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SqlStr &= "SELECT * FROM " & vbCrLf
            SqlStr &= "(" & SqlStr1 & ")Q" & vbCrLf
            SqlStr &= "WHERE (1=1) " & vbCrLf
            ' Where_ is appended as raw SQL after WHERE (1=1), so it must be empty or start with
            ' AND, e.g. "AND (Q.RowCode = '5')".
            SqlStr &= Where_ & vbCrLf
            ' SortFileds_ must not be Nothing, because Trim is called on it; an empty or blank
            ' string simply leaves out the ORDER BY.
            If SortFileds_.Trim.Length > 0 Then
                SqlStr &= "ORDER BY " & SortFileds_ & vbCrLf
            Else
                SqlStr &= "" & vbCrLf
            End If
            SqlStr &= "" & vbCrLf

            Cn.Open()
            SqlCmd.Connection = Cn
            SqlCmd.CommandType = CommandType.Text
            SqlCmd.CommandText = SqlStr
            ' The company filter is the only parameter; Where_ and SortFileds_ become part of the
            ' command text itself.
            SqlCmd.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
            DA.SelectCommand = SqlCmd
            DA.Fill(DS)

        Catch ex As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_All"
            End With
            Throw
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_All"
            End With
            Throw
        Finally
            SqlCmd.Dispose()
            DA.Dispose()
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try

        Return DS.Tables(0)
    End Function

    ''' <summary>
    ''' Returns True when no other row of the current company matches RowCode_ in any of three
    ''' forms. Pass the record's own RowID when editing so that the record does not clash with
    ''' itself, and a RowID that does not exist when inserting. If the query fails, Result stays
    ''' False, so an error reads as "not unique".
    ''' </summary>
    Public Function IsUnique_RowCode(RowCode_ As String, RowID_ As Long) As Boolean

        Dim Result As Boolean = False
        Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim SqlCmd As New SqlClient.SqlCommand
        Try


            Dim SqlStr = ""
            SqlStr &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SqlStr &= "SELECT COUNT(*) " & vbCrLf
            SqlStr &= "FROM AT_Device A" & vbCrLf
            SqlStr &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            ' The empty string pieces leave the pattern as the parameter alone, so this is a LIKE
            ' match in which % or _ inside the value act as wildcards rather than literal
            ' characters.
            SqlStr &= "AND ((A.RowCode LIKE N'" & "" & "' + @RowCode + '" & "')" & vbCrLf
            ' The same code is also compared in the forms returned by GetFarsi and GetArabic, so a
            ' match in any of the three forms counts as a duplicate.
            SqlStr &= "OR (A.RowCode LIKE N'" & "" & "' + @RowCode_Farsi + '" & "')" & vbCrLf
            SqlStr &= "OR (A.RowCode LIKE N'" & "" & "' + @RowCode_Arabic + '" & "'))" & vbCrLf
            ' Example: when row 5 is edited to code "A1", row 5 itself is excluded, and if row 8
            ' already holds "A1" the count is 1 and the method returns False.
            SqlStr &= "AND (A.RowID <> @RowID)" & vbCrLf
            SqlStr &= "" & vbCrLf

            Cn.Open()
            SqlCmd.Connection = Cn
            ' CommandTimeout is in seconds, so this query may run for up to 2000 seconds before it
            ' fails.
            SqlCmd.CommandTimeout = 2000
            SqlCmd.CommandType = CommandType.Text
            SqlCmd.CommandText = SqlStr
            With SqlCmd
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@RowCode", RowCode_)
                .Parameters.AddWithValue("@RowCode_Farsi", WelmeviaValidation.Validating.GetFarsi(RowCode_))
                .Parameters.AddWithValue("@RowCode_Arabic", WelmeviaValidation.Validating.GetArabic(RowCode_))
                .Parameters.AddWithValue("@RowID", RowID_)
                If CLng(WelmeviaValidation.Validating.GetNumericValue(SqlCmd.ExecuteScalar, 0)) = 0 Then
                    Result = True
                Else
                    Result = False
                End If
            End With

        Catch ex As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "IsUnique_RowCode"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "IsUnique_RowCode"
            End With
        Finally
            SqlCmd = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Same check as IsUnique_RowCode but on RowName: only the current company's rows count, the
    ''' row with RowID_ is excluded, and any failure returns False.
    ''' </summary>
    Public Function IsUnique_RowName(RowName_ As String, RowID_ As Long) As Boolean

        Dim Result As Boolean = False
        Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim SqlCmd As New SqlClient.SqlCommand
        Try


            Dim SqlStr = ""
            SqlStr &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SqlStr &= "SELECT COUNT(*) " & vbCrLf
            SqlStr &= "FROM AT_Device A" & vbCrLf
            SqlStr &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SqlStr &= "AND ((A.RowName LIKE N'" & "" & "' + @RowName + '" & "')" & vbCrLf
            SqlStr &= "OR (A.RowName LIKE N'" & "" & "' + @RowName_Farsi + '" & "')" & vbCrLf
            SqlStr &= "OR (A.RowName LIKE N'" & "" & "' + @RowName_Arabic + '" & "'))" & vbCrLf
            SqlStr &= "AND (A.RowID <> @RowID)" & vbCrLf
            SqlStr &= "" & vbCrLf

            Cn.Open()
            SqlCmd.Connection = Cn
            SqlCmd.CommandTimeout = 2000
            SqlCmd.CommandType = CommandType.Text
            SqlCmd.CommandText = SqlStr
            With SqlCmd
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@RowName", RowName_)
                .Parameters.AddWithValue("@RowName_Farsi", WelmeviaValidation.Validating.GetFarsi(RowName_))
                .Parameters.AddWithValue("@RowName_Arabic", WelmeviaValidation.Validating.GetArabic(RowName_))
                .Parameters.AddWithValue("@RowID", RowID_)
                If CLng(WelmeviaValidation.Validating.GetNumericValue(SqlCmd.ExecuteScalar, 0)) = 0 Then
                    Result = True
                Else
                    Result = False
                End If
            End With

        Catch ex As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "IsUnique_RowName"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "IsUnique_RowName"
            End With
        Finally
            SqlCmd = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Suggests the next numeric code for the current company as a string. On a database error the
    ''' catch leaves Result as "", so callers should treat an empty result as failure.
    ''' </summary>
    Public Function Get_New_RowCode() As String

        Dim Result As String = ""
        Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim SqlCmd As New SqlClient.SqlCommand
        Try


            Dim SqlStr = ""
            SqlStr &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            ' The CASE keeps only codes made of digits alone, because ISNUMERIC also accepts
            ' values such as "1e5" or "-3" that are not plain digit strings. Example: codes "7",
            ' "12", "A3" give MAX 12, so the result is "13"; with no numeric codes ISNULL gives 0
            ' and the result is "1".
            SqlStr &= "SELECT ISNULL(MAX(CAST(CASE WHEN V.RowCode NOT LIKE '%[^0-9]%' THEN V.RowCode END AS BIGINT)),0) + 1" & vbCrLf
            SqlStr &= "FROM" & vbCrLf
            SqlStr &= "(" & vbCrLf
            SqlStr &= "SELECT A.RowCode" & vbCrLf
            SqlStr &= "FROM AT_Device A" & vbCrLf
            ' The ISNUMERIC pre-filter narrows the rows, and the stricter CASE above decides what
            ' is actually cast to BIGINT.
            SqlStr &= "WHERE (ISNUMERIC(A.RowCode) = 1)" & vbCrLf
            SqlStr &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SqlStr &= ")V" & vbCrLf
            SqlStr &= "" & vbCrLf

            Cn.Open()
            SqlCmd.Connection = Cn
            SqlCmd.CommandTimeout = 2000
            SqlCmd.CommandType = CommandType.Text
            SqlCmd.CommandText = SqlStr
            SqlCmd.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
            ' ISNULL in the query means a value is always returned on success; -1 is only the
            ' fallback handed to GetNumericValue.
            Result = CStr(WelmeviaValidation.Validating.GetNumericValue(SqlCmd.ExecuteScalar, -1))

        Catch ex As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_New_RowCode"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Get_New_RowCode"
            End With
        Finally
            SqlCmd = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Reads one RowCode by RowID, without a company filter; "" is the fallback passed to
    ''' GetStringValue, and the method also returns "" after an error, so a missing row and a
    ''' failure look alike to the caller.
    ''' </summary>
    Public Function Get_RowCode(RowID_ As Long) As String

        Dim Result As String = ""
        Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim SqlCmd As New SqlClient.SqlCommand
        Try


            Dim SqlStr = ""
            SqlStr &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SqlStr &= "SELECT A.RowCode " & vbCrLf
            SqlStr &= "FROM AT_Device A" & vbCrLf
            SqlStr &= "WHERE (A.RowID = @RowID)" & vbCrLf
            SqlStr &= "" & vbCrLf

            Cn.Open()
            SqlCmd.Connection = Cn
            SqlCmd.CommandTimeout = 2000
            SqlCmd.CommandType = CommandType.Text
            SqlCmd.CommandText = SqlStr
            SqlCmd.Parameters.AddWithValue("@RowID", RowID_)
            Result = WelmeviaValidation.Validating.GetStringValue(SqlCmd.ExecuteScalar, "")

        Catch ex As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_RowCode"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Get_RowCode"
            End With
        Finally
            SqlCmd = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Same as Get_RowCode but reads RowName; an empty result can mean no row, a stored empty name,
    ''' or an error recorded in PublicVariables.Err_.
    ''' </summary>
    Public Function Get_RowName(RowID_ As Long) As String

        Dim Result As String = ""
        Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim SqlCmd As New SqlClient.SqlCommand
        Try


            Dim SqlStr = ""
            SqlStr &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SqlStr &= "SELECT A.RowName " & vbCrLf
            SqlStr &= "FROM AT_Device A" & vbCrLf
            SqlStr &= "WHERE (A.RowID = @RowID)" & vbCrLf
            SqlStr &= "" & vbCrLf

            Cn.Open()
            SqlCmd.Connection = Cn
            SqlCmd.CommandTimeout = 2000
            SqlCmd.CommandType = CommandType.Text
            SqlCmd.CommandText = SqlStr
            SqlCmd.Parameters.AddWithValue("@RowID", RowID_)
            Result = WelmeviaValidation.Validating.GetStringValue(SqlCmd.ExecuteScalar, "")

        Catch ex As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_RowName"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Get_RowName"
            End With
        Finally
            SqlCmd = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Checks only that the row still exists. When it does not, it sets a fixed message and, if
    ''' IsShowErrMsg_ is True, shows it through MsgErr.
    ''' </summary>
    Public Function CanEdit(RowID_ As Long, IsShowErrMsg_ As Boolean) As Boolean

        Dim Result As Boolean = False
        ' Clearing first means Err_ after the call reflects only this check and not an earlier
        ' operation.
        PublicVariables.Err_.ClearErr()

        ' Select_By_RowID rethrows database errors, so a connection failure leaves this method as
        ' an exception rather than returning False.
        If Select_By_RowID(RowID_).Rows.Count = 0 Then
            PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
        Else
            Result = True
        End If

        If Not Result And IsShowErrMsg_ Then PublicVariables.Err_.MsgErr()

        Return Result
    End Function

    ''' <summary>
    ''' Same existence check as CanEdit with a delete-specific message; no other rows are checked
    ''' for references to this record before deletion is allowed.
    ''' </summary>
    Public Function CanDelete(RowID_ As Long, IsShowErrMsg_ As Boolean) As Boolean

        Dim Result As Boolean = False
        PublicVariables.Err_.ClearErr()

        If Select_By_RowID(RowID_).Rows.Count = 0 Then
            PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
        Else
            Result = True
        End If

        If Not Result And IsShowErrMsg_ Then PublicVariables.Err_.MsgErr()

        Return Result
    End Function

End Class
End Namespace
