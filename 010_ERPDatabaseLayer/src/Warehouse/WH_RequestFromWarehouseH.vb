Imports ERP_Common
Imports WelmeviaLibrary.Common.Common
Imports WelmeviaLibrary
Namespace Warehouse
''' <summary>
''' Data-access class for header rows of the WH_RequestFromWarehouseH table. The write methods run
''' on the shared Conn and Trans, while each read method opens and closes its own connection built
''' from CnString.
''' </summary>
Public Class WH_RequestFromWarehouseH
    ''' <summary>
    ''' Prefix for Err_.ErrRutine, so a recorded error names this class followed by the method, e.g.
    ''' "...WH_RequestFromWarehouseH.Insert_".
    ''' </summary>
    Const ClassFullName_ As String = "ERP_DatabaseLayer.Warehouse.WH_RequestFromWarehouseH."
    Public Const TableName_ As String = "WH_RequestFromWarehouseH"
    Public Const RowID As String = "RowID"
    Public Const GN_Company_ID As String = "GN_Company_ID"
    Public Const WH_Warehouse_ID As String = "WH_Warehouse_ID"
    Public Const HO_OrganizationChart_ID As String = "HO_OrganizationChart_ID"
    Public Const GN_Person_GN_Fix_PersonType_ID As String = "GN_Person_GN_Fix_PersonType_ID"
    Public Const DocNo As String = "DocNo"
    Public Const FDate As String = "FDate"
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
    ''' Insert_, Update_ and Delete_ attach this transaction to their commands, so all their writes
    ''' commit or roll back together under the caller's control.
    ''' </summary>
    Private Trans As SqlClient.SqlTransaction
    Public Property Transaction() As SqlClient.SqlTransaction
        Get
            Return Trans
        End Get
        Set(ByVal Value As SqlClient.SqlTransaction)
            Trans = Value
        End Set
    End Property
    ''' <summary>
    ''' Used only by the write methods, which never open or close it; it must already be open and
    ''' belong to Trans.
    ''' </summary>
    Private Conn As SqlClient.SqlConnection
    Public Property Connection() As SqlClient.SqlConnection
        Get
            Return Conn
        End Get
        Set(ByVal Value As SqlClient.SqlConnection)
            Conn = Value
        End Set
    End Property

    ''' <summary>
    ''' Constructor for writing; the parameterless one leaves Conn and Trans as Nothing until the
    ''' properties are set.
    ''' </summary>
    Public Sub New(ByVal _Transaction As SqlClient.SqlTransaction, ByVal _Connection As SqlClient.SqlConnection)
        Trans = _Transaction
        Conn = _Connection
    End Sub

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Inserts one header row and returns True on success. Any exception is recorded in Err_ and
    ''' reported as False rather than rethrown, so callers must check the result.
    ''' </summary>
    Public Function Insert_(ByVal WH_Warehouse_ID_ As Long, ByVal _
    HO_OrganizationChart_ID_ As Object, ByVal _
    GN_Person_GN_Fix_PersonType_ID_ As Object, ByVal _
    DocNo_ As Long, ByVal _
    FDate_ As String, ByVal _
    RowDesc_ As String, ByVal _
    UniqueIdentifierValue_ As String) As Boolean
        Dim Result_ As Boolean = False
        Dim Command_ As New SqlClient.SqlCommand
        Try
            ' -1 marks "no value" for the two optional links and is replaced with DBNull, so the
            ' column is stored as NULL; e.g. passing -1 for HO_OrganizationChart_ID_ leaves that
            ' link empty.
            If HO_OrganizationChart_ID_ = -1 Then
                HO_OrganizationChart_ID_ = DBNull.Value
            End If
            If GN_Person_GN_Fix_PersonType_ID_ = -1 Then
                GN_Person_GN_Fix_PersonType_ID_ = DBNull.Value
            End If
            ' Company, inserting user, Farsi date and time come from the session rather than from
            ' parameters, so every inserted row belongs to the current company and user.
            Dim GN_Company_ID_ As Integer = CurrentCompanyInfo_.RowID
            Dim InsertedBy_ As Integer = CurrentUserInfo_.RowID
            Dim FDateInsert_ As String = FarsiDate.strFarsiDate
            Dim FTimeInsert_ As String = MyFormatTime()

            ' FieldSet_ and ValueSet_ pair up by position; adding or reordering a column in one
            ' array without the other would write values into the wrong columns.
            Dim FieldSet_() As Object = {GN_Company_ID, HO_OrganizationChart_ID, GN_Person_GN_Fix_PersonType_ID, WH_Warehouse_ID, DocNo, FDate, RowDesc, UniqueIdentifierValue, _
            InsertedBy, FDateInsert, FTimeInsert}
            Dim ValueSet_() As Object = {GN_Company_ID_, HO_OrganizationChart_ID_, GN_Person_GN_Fix_PersonType_ID_, WH_Warehouse_ID_, DocNo_, FDate_, _
                RowDesc_, UniqueIdentifierValue_, _
            InsertedBy_, FDateInsert_, FTimeInsert_}
            Command_ = WelmeviaSQL.SQL_Builder.Build_Insert_Command( _
                TableName_, FieldSet_, ValueSet_)
            Command_.Connection = Conn
            Command_.Transaction = Trans
            Command_.CommandTimeout = 300
            ' Runs inside Trans, so the row is not committed until the caller commits.
            Command_.ExecuteNonQuery()
            Result_ = True
        Catch ex As SqlClient.SqlException
            With Err_
                .ErrDesc = ex.Message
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
            ' Runs on success and on failure, releasing the command returned by the SQL builder.
            Command_.Dispose()
        End Try

        Return Result_
    End Function

    ''' <summary>
    ''' Updates the editable fields of the row with RowID_. Company, inserted-by data and
    ''' UniqueIdentifierValue are left unchanged. Returns False and records Err_ on any error.
    ''' </summary>
    Public Function Update_(ByVal RowID_ As Long, ByVal _
     HO_OrganizationChart_ID_ As Object, ByVal _
     GN_Person_GN_Fix_PersonType_ID_ As Object, ByVal _
     WH_Warehouse_ID_ As Long, ByVal _
     DocNo_ As Long, ByVal _
     FDate_ As String, ByVal _
     RowDesc_ As String) As Boolean
        Dim Result_ As Boolean = False
        Dim Command_ As New SqlClient.SqlCommand
        Try
            ' Same -1 to DBNull rule as in Insert_.
            If HO_OrganizationChart_ID_ = -1 Then
                HO_OrganizationChart_ID_ = DBNull.Value
            End If
            If GN_Person_GN_Fix_PersonType_ID_ = -1 Then
                GN_Person_GN_Fix_PersonType_ID_ = DBNull.Value
            End If
            Dim UpdatedBy_ As Integer = CurrentUserInfo_.RowID
            Dim FDateUpdate_ As String = FarsiDate.strFarsiDate
            Dim FTimeUpdate_ As String = MyFormatTime()
            ' UpdateServerDateTime and RowUpdateVersion receive SQL expression text tagged
            ' <<Sql_Keyword>> instead of plain data. As written, the version expression adds one
            ' to the stored value, so a row at version 4 moves to 5 on each update.
            Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "

            Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "
            Dim FieldSet_() As Object = _
            {HO_OrganizationChart_ID, GN_Person_GN_Fix_PersonType_ID, WH_Warehouse_ID, DocNo, FDate, RowDesc, _
            UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime, RowUpdateVersion}
            Dim ValueSet_() As Object = _
                {HO_OrganizationChart_ID_, GN_Person_GN_Fix_PersonType_ID_, WH_Warehouse_ID_, DocNo_, FDate_, RowDesc_, _
                UpdatedBy_, FDateUpdate_, FTimeUpdate_, UpdateServerDateTime_, RowUpdateVersion_}
            Command_ = WelmeviaSQL.SQL_Builder.Build_Update_Command( _
                TableName_, FieldSet_, ValueSet_, _
                "(" & RowID & " = @" & RowID & ")")
            Command_.Connection = Conn
            Command_.Transaction = Trans
            Command_.CommandTimeout = 300
            ' Binds the parameter named in the WHERE clause built above. The affected row count is
            ' not checked, so an unknown RowID_ still returns True.
            Command_.Parameters.AddWithValue("@" & RowID, RowID_)
            Command_.ExecuteNonQuery()
            Result_ = True
        Catch ex As SqlClient.SqlException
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
            Command_.Dispose()
        End Try

        Return Result_
    End Function

    ''' <summary>
    ''' Deletes a header and its dependents in a fixed order: appendix records first, then detail
    ''' rows, then the header itself, all on the same Trans.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Long) As Boolean
        Dim Result_ As Boolean = False
        Dim Command_ As New SqlClient.SqlCommand
        Try
            Dim GN_Appendix_ As New General.GN_Appendix(Trans, Conn)
            ' If appendix deletion fails, the function exits at once and returns False, leaving
            ' the detail and header rows in place; the caller can then roll back Trans.
            If Not GN_Appendix_.Delete_(Enums.GN_Fix_AppendixType.WH_RequestFromWarehouseH, RowID_) Then Exit Function
            Dim WH_RequestFromWarehouseD_ As New WH_RequestFromWarehouseD(Trans, Conn)
            ' Detail rows refer to the header through WH_RequestFromWarehouseH_ID (see the join in
            ' Select_All), so they go before it. A failure here also returns False early.
            If Not WH_RequestFromWarehouseD_.Delete_4(RowID_) Then Exit Function
            Dim FieldSet_() As Object = {RowID}
            Dim ValueSet_() As Object = {RowID_}
            ' Deletes by RowID alone, with no company filter.
            Command_ = WelmeviaSQL.SQL_Builder.Build_Delete_Command( _
                TableName_, FieldSet_, ValueSet_)
            Command_.Connection = Conn
            Command_.Transaction = Trans
            Command_.CommandTimeout = 300
            Command_.ExecuteNonQuery()
            Result_ = True
        Catch ex As SqlClient.SqlException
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
            Command_.Dispose()
        End Try

        Return Result_
    End Function

    ''' <summary>
    ''' Reads one header by RowID on a fresh connection from CnString, independent of Conn and
    ''' Trans. Unlike the write methods, it rethrows errors after recording them in Err_. When
    ''' nothing matches, Tables(0) is an empty table.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable
        Dim DataSet_ As New DataSet
        Dim DataAdapter_ As New SqlClient.SqlDataAdapter
        Dim Connection_ As New SqlClient.SqlConnection(CnString)
        Dim Command_ As New SqlClient.SqlCommand

        Try
            Connection_.Open()
            Command_ = WelmeviaSQL.SQL_Builder.Build_SelectAll_Command( _
                TableName_, "(" & RowID & " = @" & RowID & ")")
            Command_.Connection = Connection_
            Command_.CommandTimeout = MaxDBCommandTimeout
            Command_.Parameters.AddWithValue("@" & RowID, RowID_)
            DataAdapter_.SelectCommand = Command_
            DataAdapter_.Fill(DataSet_)
        Catch ex As SqlClient.SqlException
            With Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_By_" & RowID
            End With
            Throw
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_By_" & RowID
            End With
            Throw
        Finally
            Command_.Dispose()
            DataAdapter_.Dispose()
            If Connection_.State = ConnectionState.Open Then
                Connection_.Close()
            End If
        End Try

        Return DataSet_.Tables(0)
    End Function

    ''' <summary>
    ''' Lists the current company's headers together with display columns from joined tables. -1 in
    ''' any of the three ID arguments means "no filter" on that column. SearchDocs_ picks whether
    ''' the date range, the DocNo range or neither is applied.
    ''' </summary>
    Public Function Select_All(
    ByVal WH_Warehouse_ID_ As Long,
    ByVal HO_OrganizationChart_ID_ As Long,
    ByVal GN_Person_GN_Fix_PersonType_ID_ As Long,
    ByVal FDate_1_ As String,
    ByVal FDate_2_ As String,
    ByVal DocNo_1_ As Long,
    ByVal DocNo_2_ As Long,
    ByVal SearchDocs_ As Enums.SearchDocs,
    ByVal Where_ As String,
    ByVal SortFileds_ As String) As DataTable
        Dim DataSet_ As New DataSet
        Dim DataAdapter_ As New SqlClient.SqlDataAdapter
        Dim Connection_ As New SqlClient.SqlConnection(CnString)
        Dim Command_ As New SqlClient.SqlCommand
        Try
            Dim SQLQuery_ As String = ""
            SQLQuery_ &= "SELECT A.*" & vbCrLf
            ' ISNULL turns a missing count into 0, so a header with no matching detail rows shows
            ' Count_DocD = 0 instead of NULL.
            SQLQuery_ &= ",ISNULL(DD.Count_DocD,0) AS Count_DocD" & vbCrLf
            SQLQuery_ &= ",WH.RowName AS WH_Warehouse_ID_N" & vbCrLf
            SQLQuery_ &= ",OC.FullRowCode AS HO_OrganizationChart_ID_C" & vbCrLf
            SQLQuery_ &= ",OC.FullRowName AS HO_OrganizationChart_ID_N" & vbCrLf
            SQLQuery_ &= ",PFPT.RowCode AS GN_Person_GN_Fix_PersonType_ID_C" & vbCrLf
            SQLQuery_ &= ",P.RowName AS GN_Person_ID_N" & vbCrLf
            SQLQuery_ &= ",U1.RowName AS InsertedBy_N" & vbCrLf
            SQLQuery_ &= ",U2.RowName AS UpdatedBy_N" & vbCrLf
            SQLQuery_ &= "FROM WH_RequestFromWarehouseH A " & vbCrLf
            SQLQuery_ &= "LEFT JOIN " & vbCrLf
            SQLQuery_ &= "(" & vbCrLf
            ' Subquery that counts, per header, the company's detail rows whose
            ' WH_RequestFromWarehouseD_ID is NULL. The LEFT JOIN keeps headers that have no such
            ' rows.
            SQLQuery_ &= "SELECT A.WH_RequestFromWarehouseH_ID" & vbCrLf
            SQLQuery_ &= ",COUNT(*) AS Count_DocD" & vbCrLf
            SQLQuery_ &= "FROM dbo.WH_RequestFromWarehouseD A" & vbCrLf
            SQLQuery_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SQLQuery_ &= "AND (A.WH_RequestFromWarehouseD_ID IS NULL)" & vbCrLf
            SQLQuery_ &= "GROUP BY A.WH_RequestFromWarehouseH_ID" & vbCrLf
            SQLQuery_ &= ")DD" & vbCrLf
            SQLQuery_ &= "ON A.RowID = DD.WH_RequestFromWarehouseH_ID" & vbCrLf
            ' All lookups are LEFT JOINs, so a header whose warehouse, chart entry, person or
            ' users are NULL or absent still appears, with NULL names.
            SQLQuery_ &= "LEFT JOIN WH_Warehouse WH ON A.WH_Warehouse_ID = WH.RowID" & vbCrLf
            SQLQuery_ &= "LEFT JOIN HO_OrganizationChart OC ON A.HO_OrganizationChart_ID = OC.RowID" & vbCrLf
            SQLQuery_ &= "LEFT JOIN GN_Person_GN_Fix_PersonType PFPT ON A.GN_Person_GN_Fix_PersonType_ID = PFPT.RowID" & vbCrLf
            SQLQuery_ &= "LEFT JOIN GN_Person P ON PFPT.GN_Person_ID = P.RowID" & vbCrLf
            SQLQuery_ &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
            SQLQuery_ &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
            SQLQuery_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf

            ' Filters are appended only for real IDs; e.g. WH_Warehouse_ID_ = 3 adds "AND
            ' (A.WH_Warehouse_ID = @WH_Warehouse_ID)", while -1 adds nothing.
            If WH_Warehouse_ID_ <> -1 Then
                SQLQuery_ &= "AND (A.WH_Warehouse_ID = @WH_Warehouse_ID)" & vbCrLf
            End If
            If HO_OrganizationChart_ID_ <> -1 Then
                SQLQuery_ &= "AND (A.HO_OrganizationChart_ID = @HO_OrganizationChart_ID)" & vbCrLf
            End If
            If GN_Person_GN_Fix_PersonType_ID_ <> -1 Then
                SQLQuery_ &= "AND (A.GN_Person_GN_Fix_PersonType_ID = @GN_Person_GN_Fix_PersonType_ID)" & vbCrLf
            End If
            ' BETWEEN includes both ends, so SearchDocs_ = DocNo with 10 and 20 returns DocNo 10
            ' through 20. The CurrentYear case adds no condition here.
            Select Case SearchDocs_
                Case Enums.SearchDocs.FDate
                    SQLQuery_ &= "AND (A.FDate BETWEEN @FDate_1 AND @FDate_2 )" & vbCrLf
                Case Enums.SearchDocs.DocNo
                    SQLQuery_ &= "AND (A.DocNo BETWEEN @DocNo_1 AND @DocNo_2 )" & vbCrLf
                Case Enums.SearchDocs.CurrentYear

            End Select
            SQLQuery_ &= vbCrLf

            ' The query is wrapped as Q so Where_ and SortFileds_ can refer to aliased columns
            ' such as WH_Warehouse_ID_N or Count_DocD.
            Dim _SelectSQLstring As String = ""
            ' READ UNCOMMITTED lets the read proceed without waiting on locks, at the cost of
            ' possibly seeing uncommitted rows.
            _SelectSQLstring &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            _SelectSQLstring &= "SELECT * FROM " & vbCrLf
            _SelectSQLstring &= "(" & SQLQuery_ & ")Q" & vbCrLf
            _SelectSQLstring &= "WHERE (1=1) " & vbCrLf
            ' Where_ is appended verbatim after WHERE (1=1), so a non-empty fragment must start
            ' with AND or OR; an empty string adds no filter.
            _SelectSQLstring &= "" & Where_ & vbCrLf
            ' ORDER BY is added only when SortFileds_ has non-blank text, which is inserted as
            ' given.
            If SortFileds_.Trim.Length > 0 Then
                _SelectSQLstring &= "ORDER BY " & SortFileds_ & vbCrLf
            End If
            _SelectSQLstring &= vbCrLf
            Connection_.Open()
            Command_.Connection = Connection_
            Command_.CommandTimeout = MaxDBCommandTimeout
            Command_.CommandType = CommandType.Text
            Command_.CommandText = _SelectSQLstring
            ' All eight parameters are always bound, even those whose conditions were not
            ' appended; the ones the query does not reference have no effect.
            With Command_
                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@WH_Warehouse_ID", WH_Warehouse_ID_)
                .Parameters.AddWithValue("@HO_OrganizationChart_ID", HO_OrganizationChart_ID_)
                .Parameters.AddWithValue("@GN_Person_GN_Fix_PersonType_ID", GN_Person_GN_Fix_PersonType_ID_)
                .Parameters.AddWithValue("@FDate_1", FDate_1_)
                .Parameters.AddWithValue("@FDate_2", FDate_2_)
                .Parameters.AddWithValue("@DocNo_1", DocNo_1_)
                .Parameters.AddWithValue("@DocNo_2", DocNo_2_)
            End With
            DataAdapter_.SelectCommand = Command_
            DataAdapter_.Fill(DataSet_)
        Catch ex As SqlClient.SqlException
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
            Command_.Dispose()
            DataAdapter_.Dispose()
            If Connection_.State = ConnectionState.Open Then
                Connection_.Close()
            End If
        End Try

        Return DataSet_.Tables(0)
    End Function

    ''' <summary>
    ''' Returns True when no other header of the current company in warehouse WH_Warehouse_ID_
    ''' already has DocNo_. Passing the row's own RowID_ excludes that row, so an edited row can
    ''' keep its number. For example, if only RowID 42 has DocNo 15 in warehouse 3, checking 15 with
    ''' RowID_ 42 gives True, and any other RowID_ gives False.
    ''' </summary>
    Public Function IsUnique_DocNo(ByVal DocNo_ As Long, ByVal WH_Warehouse_ID_ As Long, ByVal RowID_ As Long) As Boolean
        Dim Result_ As Boolean = False
        Dim Connection_ As New SqlClient.SqlConnection(CnString)
        Dim Command_ As New SqlClient.SqlCommand
        Try

            Dim SQLString_ As String = ""
            SQLString_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SQLString_ &= "SELECT COUNT(*) " & vbCrLf
            SQLString_ &= "FROM WH_RequestFromWarehouseH A" & vbCrLf
            SQLString_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SQLString_ &= "AND (A.DocNo = @DocNo)" & vbCrLf
            SQLString_ &= "AND (A.WH_Warehouse_ID = @WH_Warehouse_ID)" & vbCrLf
            SQLString_ &= "AND (A.RowID <> @RowID)" & vbCrLf
            SQLString_ &= "" & vbCrLf
            Connection_.Open()
            Command_.Connection = Connection_
            Command_.CommandTimeout = 2000
            Command_.CommandType = CommandType.Text
            Command_.CommandText = SQLString_
            With Command_
                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@DocNo", DocNo_)
                .Parameters.AddWithValue("@WH_Warehouse_ID", WH_Warehouse_ID_)
                .Parameters.AddWithValue("@RowID", RowID_)
            End With
            ' A count of 0 means unique. Any error leaves Result_ False, so a failed check reads
            ' as "not unique".
            If CType(WelmeviaValidation.Validating.GetNumericValue(Command_.ExecuteScalar(), 0), Int64) = 0 Then
                Result_ = True
            Else
                Result_ = False
            End If
        Catch ex As SqlClient.SqlException
            With Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "IsUnique_DocNo"
            End With
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "IsUnique_DocNo"
            End With
        Finally
            Command_ = Nothing
            If Connection_.State = ConnectionState.Open Then
                Connection_.Close()
            End If
        End Try
        Return Result_
    End Function

    ''' <summary>
    ''' Suggests the next DocNo for the company and warehouse as the highest existing number plus
    ''' one. A warehouse with no headers gets 1 through ISNULL(MAX, 0) + 1, and existing numbers 7,
    ''' 12 and 9 give 13. Returns -1 when an error is recorded in Err_.
    ''' </summary>
    Public Function Get_New_DocNo(ByVal WH_Warehouse_ID_ As Long) As Long
        Dim Result_ As Long = -1
        Dim Connection_ As New SqlClient.SqlConnection(CnString)
        Dim Command_ As New SqlClient.SqlCommand
        Try

            Dim SQLString_ As String = ""
            SQLString_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SQLString_ &= "SELECT ISNULL(MAX(A.DocNo),0) + 1" & vbCrLf
            SQLString_ &= "FROM WH_RequestFromWarehouseH A" & vbCrLf
            SQLString_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SQLString_ &= "AND (A.WH_Warehouse_ID = @WH_Warehouse_ID)" & vbCrLf
            SQLString_ &= "" & vbCrLf
            Connection_.Open()
            Command_.Connection = Connection_
            Command_.CommandTimeout = 2000
            Command_.CommandType = CommandType.Text
            Command_.CommandText = SQLString_
            With Command_
                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@WH_Warehouse_ID", WH_Warehouse_ID_)
            End With
            ' 1 is the default passed to GetNumericValue, matching the first number of an empty
            ' warehouse.
            Result_ = CType(WelmeviaValidation.Validating.GetNumericValue(Command_.ExecuteScalar(), 1), Int64)
        Catch ex As SqlClient.SqlException
            With Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_New_DocNo"
            End With
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Get_New_DocNo"
            End With
        Finally
            Command_ = Nothing
            If Connection_.State = ConnectionState.Open Then
                Connection_.Close()
            End If
        End Try
        Return Result_
    End Function

    ''' <summary>
    ''' Looks up the warehouse of one header by RowID, with no company filter. -1 is the default
    ''' passed to GetNumericValue and is also returned when an error is recorded in Err_.
    ''' </summary>
    Public Function Get_WH_Warehouse_ID(ByVal RowID_ As Long) As Long
        Dim Result_ As Long = -1
        Dim Connection_ As New SqlClient.SqlConnection(CnString)
        Dim Command_ As New SqlClient.SqlCommand
        Try

            Dim SQLString_ As String = ""
            SQLString_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SQLString_ &= "SELECT WH_Warehouse_ID " & vbCrLf
            SQLString_ &= "FROM WH_RequestFromWarehouseH A" & vbCrLf
            SQLString_ &= "WHERE (A.RowID = @RowID)" & vbCrLf
            SQLString_ &= "" & vbCrLf
            Connection_.Open()
            Command_.Connection = Connection_
            Command_.CommandTimeout = 2000
            Command_.CommandType = CommandType.Text
            Command_.CommandText = SQLString_
            Command_.Parameters.AddWithValue("@RowID", RowID_)
            Result_ = CType(WelmeviaValidation.Validating.GetNumericValue(Command_.ExecuteScalar(), -1), Int64)
        Catch ex As SqlClient.SqlException
            With Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_WH_Warehouse_ID"
            End With
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Get_WH_Warehouse_ID"
            End With
        Finally
            Command_ = Nothing
            If Connection_.State = ConnectionState.Open Then
                Connection_.Close()
            End If
        End Try
        Return Result_
    End Function

End Class

End Namespace
