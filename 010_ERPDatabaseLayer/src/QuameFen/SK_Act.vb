Imports System.Data.SqlClient
Imports ERP_Common
Imports WelmeviaLibrary

Namespace QuameFen
Public Class SK_Act

    ''' <summary>
    ''' Concatenated with a method name to fill ErrRutine, so a failure in Delete_ is recorded as
    ''' "ERP_DatabaseLayer.QuameFen.SK_Act.Delete_".
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.QuameFen.SK_Act."

    ''' <summary>
    ''' Every SQL_Builder call receives this table name, but Select_All writes "FROM SK_Act"
    ''' directly into its text, so renaming the table means changing both places.
    ''' </summary>
    Public Const TableName_ As String = "SK_Act"

    ''' <summary>
    ''' Each of these strings is placed into the CField arrays as a column name, so it must match
    ''' the database column exactly.
    ''' </summary>
    Public Const RowID As String = "RowID"
    Public Const GN_Company_ID As String = "GN_Company_ID"

    Public Const RowName As String = "RowName"
    Public Const Model As String = "Model"
    Public Const SerialNo As String = "SerialNo"
    Public Const IDCode As String = "IDCode"
    Public Const CalStatus As String = "CalStatus"
    Public Const Manuf As String = "Manuf"
    Public Const CalDate As String = "CalDate"
    Public Const NextCalDate As String = "NextCalDate"
    Public Const CalInterval As String = "CalInterval"
    Public Const LastServiceDate As String = "LastServiceDate"
    Public Const NextServiceDate As String = "NextServiceDate"
    Public Const LastIntermedCheckDate As String = "LastIntermedCheckDate"
    Public Const IntStatus As String = "IntStatus"
    Public Const NextIntermedCheckDate As String = "NextIntermedCheckDate"
    Public Const MaintenancePlan As String = "MaintenancePlan"
    Public Const LastCertificateNo As String = "LastCertificateNo"
    Public Const CalLaboratory As String = "CalLaboratory"
    Public Const Tolerance As String = "Tolerance"
    Public Const StandardClass As String = "StandardClass"
    Public Const PerchDate As String = "PerchDate"
    Public Const LabSection As String = "LabSection"
    Public Const H1 As String = "H1"
    Public Const H2 As String = "H2"
    Public Const H3 As String = "H3"
    Public Const H4 As String = "H4"
    Public Const H5 As String = "H5"
    Public Const H6 As String = "H6"
    Public Const H7 As String = "H7"
    Public Const H8 As String = "H8"
    Public Const AllowedUserLab As String = "AllowedUserLab"

    Public Const IsActive As String = "IsActive"
    Public Const RowDesc As String = "RowDesc"

    ''' <summary>
    ''' Callers never supply the audit columns. Insert_ fills InsertedBy, FDateInsert and
    ''' FTimeInsert itself, and Update_ fills UpdatedBy, FDateUpdate, FTimeUpdate,
    ''' UpdateServerDateTime and RowUpdateVersion.
    ''' </summary>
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
    ''' Only Insert_, Update_ and Delete_ use this connection and transaction. This class never
    ''' opens, commits or closes them, so the caller must supply an open connection and end the
    ''' transaction. The select methods open their own connection from PublicVariables.CnString
    ''' instead.
    ''' </summary>
    Private Transaction_ As SqlTransaction
    Private Connection_ As SqlConnection

    Public Property Transaction() As SqlTransaction
        Get
            Return Transaction_
        End Get
        Set(ByVal value As SqlTransaction)
            Transaction_ = value
        End Set
    End Property

    Public Property Connection() As SqlConnection
        Get
            Return Connection_
        End Get
        Set(ByVal value As SqlConnection)
            Connection_ = value
        End Set
    End Property

    ''' <summary>
    ''' Gives the write methods a caller-owned transaction and connection. Every insert, update and
    ''' delete made through this instance then commits or rolls back together.
    ''' </summary>
    Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub

    ''' <summary>
    ''' Leaves both fields Nothing. Executing a write in that state raises an exception, which is
    ''' recorded, and the method returns False. Set Connection and Transaction first, or use this
    ''' constructor only for the select and check methods.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Every column value arrives as a string and is passed through unchanged, including dates and
    ''' intervals. The result is True once ExecuteNonQuery returns without an exception. Errors are
    ''' never rethrown; they are written to PublicVariables.Err_ and the method returns False, so
    ''' callers must check the result and read Err_.
    ''' </summary>
    Public Function Insert_(ByVal RowName_ As String, ByVal Model_ As String, ByVal SerialNo_ As String, _
                            ByVal IDCode_ As String, ByVal CalStatus_ As String, ByVal Manuf_ As String, _
                            ByVal CalDate_ As String, ByVal NextCalDate_ As String, ByVal CalInterval_ As String, _
                            ByVal LastServiceDate_ As String, ByVal NextServiceDate_ As String, ByVal LastIntermedCheckDate_ As String, _
                            ByVal IntStatus_ As String, ByVal NextIntermedCheckDate_ As String, ByVal MaintenancePlan_ As String, _
                            ByVal LastCertificateNo_ As String, ByVal CalLaboratory_ As String, ByVal Tolerance_ As String, _
                            ByVal StandardClass_ As String, ByVal PerchDate_ As String, _
                            ByVal LabSection_ As String, ByVal H1_ As String, ByVal H2_ As String, ByVal H3_ As String, _
                            ByVal H4_ As String, ByVal H5_ As String, ByVal H6_ As String, ByVal H7_ As String, ByVal H8_ As String, _
                            ByVal AllowedUserLab_ As String, ByVal RowDesc_ As String, _
                            ByVal UniqueIdentifierValue_ As String) As Boolean

        Dim RowsAffected As Boolean = False
        Dim Command_ As SqlCommand = Nothing
        Try
            ' Stamps the row with the current company. Select_All later filters on that company,
            ' so a row inserted under another company will not appear there. CInt fails on a
            ' non-numeric RowID, and that failure lands in the general Exception handler.
            Dim GN_Company_ID_ As Integer = CInt(PublicVariables.CurrentCompanyInfo_.RowID)
            Dim InsertedBy_ As Integer = CInt(PublicVariables.CurrentUserInfo_.RowID)
            Dim FDateInsert_ As String = FarsiDate.strFarsiDate
            Dim FTimeInsert_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()

            ' CField and CValue are parallel arrays: element i of CField names the column that
            ' receives element i of CValue. Each holds 36 entries, and adding or removing a column
            ' means editing both at the same position. RowID and IsActive are not written here, so
            ' the database supplies them.
            Dim CField() As Object = {RowName, Model, SerialNo, _
                                      IDCode, CalStatus, Manuf, _
                                      CalDate, NextCalDate, CalInterval, _
                                      LastServiceDate, NextServiceDate, LastIntermedCheckDate, _
                                      IntStatus, NextIntermedCheckDate, MaintenancePlan, _
                                      LastCertificateNo, CalLaboratory, Tolerance, _
                                      StandardClass, PerchDate, _
                                      LabSection, H1, H2, H3, H4, H5, H6, H7, H8, _
                                      AllowedUserLab, RowDesc, _
                                      GN_Company_ID, InsertedBy, FDateInsert, FTimeInsert, UniqueIdentifierValue}

            Dim CValue() As Object = {RowName_, Model_, SerialNo_, _
                                        IDCode_, CalStatus_, Manuf_, _
                                        CalDate_, NextCalDate_, CalInterval_, _
                                        LastServiceDate_, NextServiceDate_, LastIntermedCheckDate_, _
                                        IntStatus_, NextIntermedCheckDate_, MaintenancePlan_, _
                                        LastCertificateNo_, CalLaboratory_, Tolerance_, _
                                        StandardClass_, PerchDate_, _
                                        LabSection_, H1_, H2_, H3_, H4_, H5_, H6_, H7_, H8_, _
                                        AllowedUserLab_, RowDesc_, _
                                        GN_Company_ID_, InsertedBy_, FDateInsert_, FTimeInsert_, UniqueIdentifierValue_}

            ' The builder only produces the command. Attaching the caller's connection and
            ' transaction afterwards is what enlists the insert in that transaction.
            Command_ = WelmeviaSQL.SQL_Builder.Build_Insert_Command(TableName_, CField, CValue)
            Command_.Connection = Connection_
            Command_.Transaction = Transaction_
            Command_.ExecuteNonQuery()
            ' Reached only when ExecuteNonQuery returned, so True means the statement ran, not
            ' that a particular row count came back.
            RowsAffected = True
        Catch Ex As SqlException
            With PublicVariables.Err_
                .ErrDesc = Ex.Message
                .ErrNumber = Err().Number & " / " & Ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Insert_"
            End With
        Catch Ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Ex.Message
                .ErrNumber = Err().Number
                .ErrRutine = ClassFullName_ & "Insert_"
            End With
        Finally
            ' Command_ starts as Nothing and stays Nothing if the builder or an earlier step
            ' threw, hence the check before Dispose.
            If Command_ IsNot Nothing Then Command_.Dispose()
        End Try
        Return RowsAffected
    End Function

    ''' <summary>
    ''' Rewrites every editable column of the row with this RowID. GN_Company_ID, IsActive,
    ''' UniqueIdentifierValue and the insert audit columns are left untouched. Returns True only if
    ''' at least one row changed. A RowID that matches nothing returns False without writing
    ''' anything to Err_.
    ''' </summary>
    Public Function Update_(ByVal RowID_ As Long, ByVal RowName_ As String, ByVal Model_ As String, ByVal SerialNo_ As String, _
                            ByVal IDCode_ As String, ByVal CalStatus_ As String, ByVal Manuf_ As String, _
                            ByVal CalDate_ As String, ByVal NextCalDate_ As String, ByVal CalInterval_ As String, _
                            ByVal LastServiceDate_ As String, ByVal NextServiceDate_ As String, ByVal LastIntermedCheckDate_ As String, _
                            ByVal IntStatus_ As String, ByVal NextIntermedCheckDate_ As String, ByVal MaintenancePlan_ As String, _
                            ByVal LastCertificateNo_ As String, ByVal CalLaboratory_ As String, ByVal Tolerance_ As String, _
                            ByVal StandardClass_ As String, ByVal PerchDate_ As String, _
                            ByVal LabSection_ As String, ByVal H1_ As String, ByVal H2_ As String, ByVal H3_ As String, _
                            ByVal H4_ As String, ByVal H5_ As String, ByVal H6_ As String, ByVal H7_ As String, ByVal H8_ As String, _
                            ByVal AllowedUserLab_ As String, ByVal RowDesc_ As String) As Boolean

        Dim RowsAffected As Boolean = False
        Dim Command_ As SqlCommand = Nothing
        Try
            Dim UpdatedBy_ As Integer = CInt(PublicVariables.CurrentUserInfo_.RowID)
            Dim FDateUpdate_ As String = FarsiDate.strFarsiDate
            Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()
            ' These two values are SQL expression text behind Sql_Keyword rather than data, so the
            ' database computes them. The server clock fills UpdateServerDateTime, and
            ' RowUpdateVersion rises from its stored value, for example 4 becomes 5.
            Dim UpdateServerDateTime_ As String = Sql_Keyword & " GETDATE() "

            Dim RowUpdateVersion_ As String = Sql_Keyword & " (RowUpdateVersion + 1) "

            Dim CField() As Object = {RowName, Model, SerialNo, _
                                     IDCode, CalStatus, Manuf, _
                                     CalDate, NextCalDate, CalInterval, _
                                     LastServiceDate, NextServiceDate, LastIntermedCheckDate, _
                                     IntStatus, NextIntermedCheckDate, MaintenancePlan, _
                                     LastCertificateNo, CalLaboratory, Tolerance, _
                                     StandardClass, PerchDate, _
                                     LabSection, H1, H2, H3, H4, H5, H6, H7, H8, _
                                     AllowedUserLab, RowDesc, _
                                     UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime, RowUpdateVersion}

            Dim CValue() As Object = {RowName_, Model_, SerialNo_, _
                                      IDCode_, CalStatus_, Manuf_, _
                                      CalDate_, NextCalDate_, CalInterval_, _
                                      LastServiceDate_, NextServiceDate_, LastIntermedCheckDate_, _
                                      IntStatus_, NextIntermedCheckDate_, MaintenancePlan_, _
                                      LastCertificateNo_, CalLaboratory_, Tolerance_, _
                                      StandardClass_, PerchDate_, _
                                      LabSection_, H1_, H2_, H3_, H4_, H5_, H6_, H7_, H8_, _
                                      AllowedUserLab_, RowDesc_, _
                                      UpdatedBy_, FDateUpdate_, FTimeUpdate_, UpdateServerDateTime_, RowUpdateVersion_}

            ' The where text references @RowID, which is added only after the builder returns. The
            ' name in the clause and in AddWithValue must stay identical.
            Command_ = WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, CField, CValue, "(RowID = @RowID)")
            Command_.Connection = Connection_
            Command_.Transaction = Transaction_
            Command_.Parameters.AddWithValue("@RowID", RowID_)
            ' A nonzero count means the row existed. Zero keeps RowsAffected False, with no
            ' exception.
            If Command_.ExecuteNonQuery() > 0 Then
                RowsAffected = True
            End If
        Catch Ex As SqlException
            With PublicVariables.Err_
                .ErrDesc = Ex.Message
                .ErrNumber = Err().Number & " / " & Ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Update_"
            End With
        Catch Ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Ex.Message
                .ErrNumber = Err().Number
                .ErrRutine = ClassFullName_ & "Update_"
            End With
        Finally
            If Command_ IsNot Nothing Then Command_.Dispose()
        End Try
        Return RowsAffected
    End Function

    ''' <summary>
    ''' Deletes by RowID through parallel where-field and where-value arrays. Returns True only when
    ''' the database reports at least one deleted row. Errors are recorded in Err_, not rethrown.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Long) As Boolean
        Dim RowsAffected As Boolean = False
        Dim Command_ As SqlCommand = New SqlCommand

        Try
            Dim CFieldWhere() As Object = {RowID}
            Dim CValueWhere() As Object = {RowID_}

            Command_ = WelmeviaSQL.SQL_Builder.Build_Delete_Command(TableName_, CFieldWhere, CValueWhere)
            Command_.Connection = Connection_
            Command_.Transaction = Transaction_
            If Command_.ExecuteNonQuery > 0 Then
                RowsAffected = True
            End If
        Catch Ex As SqlException
            With PublicVariables.Err_
                .ErrDesc = Ex.Message
                .ErrNumber = Err().Number & "/" & Ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Delete_"
            End With
        Catch Ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err().Description
                .ErrNumber = Err().Number
                .ErrRutine = ClassFullName_ & "Delete_"
            End With
        Finally
            ' Command_ is never Nothing here because it is created at its declaration, so no
            ' Nothing check is needed.
            Command_.Dispose()
        End Try
        Return RowsAffected
    End Function

    ''' <summary>
    ''' Reads one row on a fresh connection, outside any transaction held by this instance. It does
    ''' not filter by company. Unlike the write methods, it records errors in Err_ and then rethrows
    ''' them.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable
        Dim ds As New DataSet
        Dim da As New SqlDataAdapter
        Dim Connection_ As New SqlConnection(PublicVariables.CnString)
        Dim Command_ As SqlCommand = New SqlCommand
        Try
            Connection_.Open()
            Command_ = WelmeviaSQL.SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
            Command_.Connection = Connection_
            Command_.Parameters.AddWithValue("@RowID", RowID_)

            da.SelectCommand = Command_
            da.Fill(ds)
        Catch Ex As SqlException
            With PublicVariables.Err_
                .ErrDesc = Ex.Message
                .ErrNumber = Err().Number & "/" & Ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
            ' A bare Throw rethrows the same exception with its original stack, after the error
            ' details have been stored.
            Throw
        Catch Ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err().Description
                .ErrNumber = Err().Number
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
            Throw
        Finally
            Command_.Dispose()
            da.Dispose()
            ' If Open itself failed, the connection is still closed, and this check skips the
            ' Close call.
            If Connection_.State = ConnectionState.Open Then
                Connection_.Close()
            End If
        End Try
        ' Fill creates the result table even when no row matches, so an unknown RowID yields a
        ' table with zero rows rather than an error. CanEdit and CanDelete rely on that.
        Return ds.Tables(0)
    End Function

    ''' <summary>
    ''' Always restricts rows to the current company and adds each optional filter only when its
    ''' argument is not blank. Where_ is appended to an outer query. It must begin with AND or OR
    ''' and may reference any column of the inner result, including NextCalDate, FDateToday,
    ''' InsertedBy_N and UpdatedBy_N.
    ''' </summary>
    Public Function Select_All(ByVal IsActive_ As Enums.IsActive, ByVal SearchDocs_ As Enums.SearchDocs, _
                               ByVal FDate_FieldName_ As String, ByVal FDate_1_ As String, ByVal FDate_2_ As String, _
                               ByVal IntStatus_ As String, ByVal LabSection_ As String, ByVal CalStatus_ As String, _
                               ByVal RowName_ As String, ByVal Model_ As String, ByVal IDCode_ As String, _
                               ByVal Where_ As String) As DataTable
        Dim ds As New DataSet
        Dim da As New SqlDataAdapter
        Dim Connection_ As New SqlConnection(PublicVariables.CnString)
        Dim Command_ As SqlCommand = New SqlCommand
        Try
            Dim IsActive__ As String = ""
            ' Produces a fragment appended at the end of the inner WHERE. All, or any value
            ' outside these three cases, adds no IsActive condition.
            Select Case IsActive_
                Case Enums.IsActive.All
                    IsActive__ = ""
                Case Enums.IsActive.YesActive
                    IsActive__ = "and (A.IsActive=1)"
                Case Enums.IsActive.NoActive
                    IsActive__ = "and (A.IsActive=0)"
            End Select

            Dim Sql1_ As String = ""
            ' NextCalDate is left out of this column list and added back trimmed below, so the
            ' outer Where_ and callers see it without surrounding spaces.
            Sql1_ += "SELECT A.RowID, A.GN_Company_ID, A.RowName, A.Model, A.SerialNo, A.IDCode, A.CalStatus, A.Manuf, A.CalDate, A.CalInterval, A.LastServiceDate, A.NextServiceDate, A.LastIntermedCheckDate, A.IntStatus, A.NextIntermedCheckDate, A.MaintenancePlan, A.LastCertificateNo, A.CalLaboratory, A.Tolerance, A.StandardClass, A.PerchDate, A.LabSection, A.H1, A.H2, A.H3, A.H4, A.H5, A.H6, A.H7, A.H8, A.AllowedUserLab, A.IsActive, A.RowDesc, A.InsertedBy, A.UpdatedBy, A.FDateInsert, A.FDateUpdate, A.FTimeInsert, A.FTimeUpdate, A.InsertServerDateTime, A.UpdateServerDateTime, A.RowUpdateVersion, A.UniqueIdentifierValue" & vbCrLf
            Sql1_ += ", LTRIM(RTRIM(A.NextCalDate)) AS NextCalDate" & vbCrLf
            ' Returns the server date, or an empty string when PublicVariables.FDate_Server is
            ' Nothing, as a column on every row. Where_ can then compare dates such as NextCalDate
            ' against today.
            Sql1_ += ",@FDateToday AS FDateToday " & vbCrLf
            Sql1_ += ",U1.RowName AS InsertedBy_N" & vbCrLf
            Sql1_ += ",U2.RowName AS UpdatedBy_N" & vbCrLf
            Sql1_ += "FROM SK_Act A " & vbCrLf
            ' LEFT JOIN keeps rows whose InsertedBy or UpdatedBy has no matching SC_UserInfo row;
            ' the name columns then come back as DBNull.
            Sql1_ += "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
            Sql1_ += "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
            ' (1=1) lets every later condition start with AND, whichever filters are present.
            Sql1_ += "WHERE (1=1)" & vbCrLf
            Sql1_ += "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf

            Select Case SearchDocs_
                Case Enums.SearchDocs.FDate
                    ' Brackets the caller's column name and doubles any "]", so "Cal]Date" becomes
                    ' [Cal]]Date]. BETWEEN includes both ends, so a row dated exactly FDate_2 is
                    ' returned. The two other SearchDocs cases add no condition.
                    Sql1_ += "AND (A.[" & Replace(FDate_FieldName_, "]", "]]") & "] BETWEEN @FDate_1 AND @FDate_2 )" & vbCrLf
                Case Enums.SearchDocs.CreationDateTime
                Case Enums.SearchDocs.UpdatingDateTime
            End Select

            ' Whitespace-only input counts as no filter. A Nothing argument raises an exception
            ' here, which is recorded and rethrown. The parameter added later carries the
            ' untrimmed value.
            If IntStatus_.Trim.Length > 0 Then
                Sql1_ += "AND (A.IntStatus = @IntStatus)" & vbCrLf
            End If
            If LabSection_.Trim.Length > 0 Then
                Sql1_ += "AND (A.LabSection = @LabSection)" & vbCrLf
            End If
            If CalStatus_.Trim.Length > 0 Then
                Sql1_ += "AND (A.CalStatus = @CalStatus)" & vbCrLf
            End If

            ' The parameter is wrapped in "%" on both sides, so "abc" matches any RowName
            ' containing it. Any % or _ typed by the user keeps its LIKE meaning.
            If RowName_.Trim.Length > 0 Then
                Sql1_ += "AND (A.RowName LIKE N'%' + @RowName + '%' )" & vbCrLf
            End If
            If Model_.Trim.Length > 0 Then
                Sql1_ += "AND (A.Model LIKE N'%' + @Model + '%')" & vbCrLf
            End If
            If IDCode_.Trim.Length > 0 Then
                Sql1_ += "AND (A.IDCode LIKE N'%' + @IDCode + '%')" & vbCrLf
            End If

            Sql1_ += IsActive__ & vbCrLf

            Dim Sql2_ As String = ""
            ' READ UNCOMMITTED lets this query return rows from other open transactions and not
            ' wait on their locks.
            Sql2_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Sql2_ += "SELECT * FROM " & vbCrLf
            ' Wrapping the inner query as derived table Q is what lets Where_ filter on computed
            ' and joined aliases that the inner WHERE could not reference.
            Sql2_ += "(" & Sql1_ & ")Q" & vbCrLf
            Sql2_ += "WHERE (1=1) " & vbCrLf
            Sql2_ += Where_ & vbCrLf
            Sql2_ += "" & vbCrLf

            Connection_.Open()
            Command_.Connection = Connection_
            Command_.CommandType = CommandType.Text
            Command_.CommandText = Sql2_
            With Command_
                ' Every parameter is added whether or not its condition was written into the text,
                ' so the parameter list never needs to track which filters are active.
                .Parameters.AddWithValue("@FDateToday", If(PublicVariables.FDate_Server, ""))
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@FDate_1", FDate_1_)
                .Parameters.AddWithValue("@FDate_2", FDate_2_)
                .Parameters.AddWithValue("@IntStatus", IntStatus_)
                .Parameters.AddWithValue("@LabSection", LabSection_)
                .Parameters.AddWithValue("@CalStatus", CalStatus_)
                .Parameters.AddWithValue("@RowName", RowName_)
                .Parameters.AddWithValue("@Model", Model_)
                .Parameters.AddWithValue("@IDCode", IDCode_)
            End With
            da.SelectCommand = Command_
            da.Fill(ds)
        Catch Ex As SqlException
            With PublicVariables.Err_
                .ErrDesc = Ex.Message
                .ErrNumber = Err().Number & "/" & Ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_All"
            End With
            Throw
        Catch Ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err().Description
                .ErrNumber = Err().Number
                .ErrRutine = ClassFullName_ & "Select_All"
            End With
            Throw
        Finally
            Command_.Dispose()
            da.Dispose()
            If Connection_.State = ConnectionState.Open Then
                Connection_.Close()
            End If
        End Try
        ' As in Select_By_RowID, an empty result still returns a table with zero rows.
        Return ds.Tables(0)
    End Function

    ''' <summary>
    ''' Clears Err_, then only checks that the row still exists; True means it was found. An
    ''' exception from Select_By_RowID propagates out of this method instead of producing False. The
    ''' message box appears only when the result is False and IsShowErrMsg_ is True.
    ''' </summary>
    Public Function CanEdit(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
        CanEdit = False
        PublicVariables.Err_.ClearErr()
        ' A missing row leaves CanEdit False and stores a not-found message in ErrDesc for MsgErr
        ' to display.
        If Select_By_RowID(RowID_).Rows.Count = 0 Then
            PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
        Else
            CanEdit = True
        End If
        If Not CanEdit And IsShowErrMsg_ Then
            PublicVariables.Err_.MsgErr()
        End If
    End Function

    ''' <summary>
    ''' Same existence check as CanEdit, with a not-found message worded for deletion. Err_ is
    ''' cleared first, so a True result leaves no stale error behind.
    ''' </summary>
    Public Function CanDelete(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
        CanDelete = False
        PublicVariables.Err_.ClearErr()
        If Select_By_RowID(RowID_).Rows.Count = 0 Then
            PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
        Else
            CanDelete = True
        End If
        If Not CanDelete And IsShowErrMsg_ Then
            PublicVariables.Err_.MsgErr()
        End If
    End Function

End Class
End Namespace
