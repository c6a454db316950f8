Imports System.Data.SqlClient
Imports ERP_Common
Imports WelmeviaLibrary
Imports ERP_Common.Enums

Imports ERP_Common.Common
Imports WelmeviaLibrary.Common
Imports ERP_Common.Common.Common
Imports WelmeviaLibrary.WelmeviaValidation.Validating

Imports WelmeviaLibrary.WelmeviaSQL

Namespace FixedAssets
    ''' <summary>
    ''' Data-access class for the FA_Asset table. The write methods (Insert_, the Update_ variants
    ''' and Delete_) run on the caller's connection and transaction. The read, lookup and check
    ''' methods each open their own connection from CnString, close it in Finally, and never use the
    ''' stored transaction. Most methods catch errors and record them in the shared Err_ object.
    ''' Select_By_RowID, Select_All and Select_For_Depreciation record the error in Err_ and then
    ''' rethrow it.
    ''' </summary>
    Public Class FA_Asset
#Region " Fields "
#Region "Constants Fields"
        'In the BL_... class declare the Required field names, then for each query you wana, take the required field
        'names from this class:
        'a good example for this design is the Select_By_RowID for which I use ClassFullName_ and TableName_ constants

        Private Const ClassFullName_ As String = "ERP_DatabaseLayer.FixedAssets.FA_Asset."
        ''' <summary>
        ''' Public so other classes can build queries against this table; every SQL_Builder call
        ''' here also passes it as the table name.
        ''' </summary>
        Public Const TableName_ As String = "FA_Asset"

        ''' <summary>
        ''' Column names of FA_Asset, used as the entries of the Fields arrays given to SQL_Builder.
        ''' Each constant's value must match the real column name, because SQL_Builder receives
        ''' these strings and not hard-coded names.
        ''' </summary>
        Public Const RowID As String = "RowID"
        Public Const GN_Company_ID As String = "GN_Company_ID"
        Public Const FA_Fix_AssetType_ID As String = "FA_Fix_AssetType_ID"
        Public Const FA_Fix_MethodsOfAssetCreation_ID As String = "FA_Fix_MethodsOfAssetCreation_ID"
        Public Const FA_Asset_ID As String = "FA_Asset_ID"
        Public Const FA_AssetOperation_ID_Last As String = "FA_AssetOperation_ID_Last"
        Public Const RowCode As String = "RowCode"
        Public Const RowCodeSort As String = "RowCodeSort"
        Public Const RowName As String = "RowName"
        Public Const OldPlaque As String = "OldPlaque"
        Public Const FDateCreation As String = "FDateCreation"
        Public Const FDateStartExploitation As String = "FDateStartExploitation"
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
#End Region

#Region "Transaction-Connection Fields"
        ''' <summary>
        ''' Supplied by the caller and used only by the write methods, which attach them to each
        ''' command. All reads ignore them and open a separate connection, so a read does not take
        ''' part in the caller's transaction.
        ''' </summary>
        Private Transaction_ As SqlTransaction
        Private Connection_ As SqlConnection

        Public Property Transaction() As SqlTransaction
            Get
                Transaction = Me.Transaction_
            End Get
            Set(ByVal Value As SqlTransaction)
                Me.Transaction_ = Value
            End Set
        End Property

        Public Property Connection() As SqlConnection
            Get
                Connection = Me.Connection_
            End Get
            Set(ByVal Value As SqlConnection)
                Me.Connection_ = Value
            End Set
        End Property

        ''' <summary>
        ''' Use this constructor before any write call. ADO.NET requires a command on a connection
        ''' with a pending local transaction to carry that same transaction, so both values must
        ''' belong together.
        ''' </summary>
        Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
            Me.Transaction_ = _Transaction
            Me.Connection_ = _Connection
        End Sub

        ''' <summary>
        ''' Leaves Connection_ and Transaction_ as Nothing, which is enough for the read and check
        ''' methods. A write call on such an instance fails at ExecuteNonQuery, and that failure is
        ''' caught and returned as False.
        ''' </summary>
        Public Sub New()
        End Sub
#End Region

#End Region

#Region "Insert Update Delete"
        ''' <summary>
        ''' Inserts one asset row and returns True only after ExecuteNonQuery finishes without an
        ''' exception. On failure it returns False and records the message, number and routine name
        ''' in Err_ instead of throwing, so callers must check the result. The new RowID is not
        ''' returned. Company, inserting user, insert date and insert time are taken from the
        ''' current session and not from parameters.
        ''' </summary>
        Public Function Insert_(ByVal FA_Fix_AssetType_ID_ As Integer, ByVal FA_Fix_MethodsOfAssetCreation_ID_ As Object, ByVal FA_Asset_ID_ As Object, ByVal RowCode_ As String, ByVal RowName_ As String _
                                , ByVal OldPlaque_ As String, ByVal FDateCreation_ As String, ByVal FDateStartExploitation_ As String _
                                , ByVal RowDesc_ As String _
                                , ByVal UniqueIdentifierValue_ As String) As Boolean

            ' Stays False unless the statement runs, so every caught error path returns False.
            Dim IsInsert As Boolean = False

            Dim Cmd As New SqlClient.SqlCommand

            Try
                'Now we want to make Null for them:
                If FA_Fix_MethodsOfAssetCreation_ID_ = -1 Then FA_Fix_MethodsOfAssetCreation_ID_ = DBNull.Value
                ' -1 is the caller's marker for "no value": an optional creation method or parent
                ' asset of -1 is stored as NULL. Any other value, including 0, is written as
                ' given. The comparison is late-bound on an Object, so the caller may pass any
                ' numeric type.
                If FA_Asset_ID_ = -1 Then FA_Asset_ID_ = DBNull.Value

                ' Rows are always stamped with the current company and user. Because of this, the
                ' queries further down can filter on GN_Company_ID = CurrentCompanyInfo_.RowID and
                ' find what this method wrote.
                Dim GN_Company_ID_C_ As Integer = CurrentCompanyInfo_.RowID
                Dim InsertedBy_C_ As Integer = CurrentUserInfo_.RowID
                ' The insert date is a string from FarsiDate.strFarsiDate and the time comes from
                ' MyFormatTime, both taken from the client's clock at the moment of the call.
                Dim FDateInsert_C_ As String = FarsiDate.strFarsiDate
                Dim FTimeInsert_C_ As String = MyFormatTime()

                ' RowCodeSort is always computed from RowCode with width argument 10 whenever
                ' RowCode is written, here and in Update_ and Update_RowName. This keeps the two
                ' columns consistent, so any new path that writes RowCode should do the same.
                Dim RowCodeSort_ = GetRowCodeSort(RowCode_, 10)

                'we declare a field for the corresponding value in the Values array, so except there is sth like fieldA = fieldB,
                'on addition we always make correspondence between two arrays:
                ' for each Field: Fields(i) <---> Values(i)
                Dim Fields() As Object = {GN_Company_ID, FA_Fix_AssetType_ID, FA_Fix_MethodsOfAssetCreation_ID, FA_Asset_ID, RowCode, RowName _
                                          , OldPlaque, FDateCreation, FDateStartExploitation, RowCodeSort, RowDesc, UniqueIdentifierValue _
                                          , InsertedBy, FDateInsert, FTimeInsert}


                ' Values must line up index by index with Fields above, with 15 entries in each.
                ' For example, index 9 pairs RowCodeSort with RowCodeSort_. Adding or moving a
                ' column in one array without the other writes values into the wrong columns.
                Dim Values() As Object = {GN_Company_ID_C_, FA_Fix_AssetType_ID_, FA_Fix_MethodsOfAssetCreation_ID_, FA_Asset_ID_, RowCode_, RowName_ _
                                          , OldPlaque_, FDateCreation_, FDateStartExploitation_, RowCodeSort_, RowDesc_, UniqueIdentifierValue_ _
                                          , InsertedBy_C_, FDateInsert_C_, FTimeInsert_C_}


                ' The command text and its parameters come entirely from SQL_Builder, based on the
                ' two parallel arrays; this method adds no parameters of its own.
                Cmd = SQL_Builder.Build_Insert_Command(TableName_, Fields, Values)

                ' Must be set after Build_Insert_Command, because that call replaces Cmd with a
                ' new command object.
                Cmd.Connection = Connection_
                Cmd.Transaction = Transaction_

                ' The affected-row count is not read; reaching the next line is treated as
                ' success.
                Cmd.ExecuteNonQuery()

                IsInsert = True

            Catch ex As System.Data.SqlClient.SqlException
                With Err_
                    .ErrDesc = ex.Message
                    ' Keeps the VB error number and the SqlException ErrorCode together in one
                    ' string, separated by "/".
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
                ' Disposes whichever command Cmd refers to at this point: the builder's command if
                ' the build succeeded, otherwise the empty one created at declaration.
                Cmd.Dispose()
            End Try

            ' Callers should read Err_ for the reason when this is False.
            Return IsInsert
        End Function

        ''' <summary>
        ''' Rewrites the editable columns of the row with this RowID. Company, asset type, parent
        ''' asset, the latest-operation pointer and the insert stamps are not in the field list, so
        ''' this method cannot change them. Errors are handled as in Insert_. The affected-row count
        ''' is not checked, so True also comes back when no row has this RowID.
        ''' </summary>
        Public Function Update_(ByVal RowID_ As Int64, ByVal FA_Fix_MethodsOfAssetCreation_ID_ As Object _
                                   , ByVal RowCode_ As String, ByVal RowName_ As String _
                                   , ByVal OldPlaque_ As String, ByVal FDateCreation_ As String, ByVal FDateStartExploitation_ As String _
                                   , ByVal RowDesc_ As String, ByVal IsActive_ As Boolean) As Boolean

            Dim IsUpdate As Boolean = False

            Dim Cmd As New SqlClient.SqlCommand

            Try
                'Now we want to make Null for them:
                If FA_Fix_MethodsOfAssetCreation_ID_ = -1 Then FA_Fix_MethodsOfAssetCreation_ID_ = DBNull.Value

                ' The update stamps use the current user and the client date and time, the same as
                ' Insert_ does for the insert stamps.
                Dim UpdatedBy_C_ As Integer = CurrentUserInfo_.RowID
                Dim FDateUpdate_C_ As String = FarsiDate.strFarsiDate
                Dim FTimeUpdate_C_ As String = MyFormatTime()

                ' These two values are strings carrying a marker prefix and an SQL expression, not
                ' literal data. Server time and the version increment depend on how
                ' SQL_Builder.Build_Update_Command treats that prefix.
                Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
                Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

                ' RowCodeSort is recomputed so it follows the new RowCode, for example when a code
                ' is renamed.
                Dim RowCodeSort_ = GetRowCodeSort(RowCode_, 10)

                ' IsActive is written here as a Boolean, so this is the only write method in this
                ' class that can change the active flag.
                Dim Fields() As Object = {FA_Fix_MethodsOfAssetCreation_ID _
                                          , RowCode, RowName, OldPlaque, FDateCreation, FDateStartExploitation, RowCodeSort, IsActive, RowDesc _
                                          , UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime, RowUpdateVersion}

                Dim Values() As Object = {FA_Fix_MethodsOfAssetCreation_ID_ _
                                          , RowCode_, RowName_, OldPlaque_, FDateCreation_, FDateStartExploitation_, RowCodeSort_, IsActive_, RowDesc_ _
                                          , UpdatedBy_C_, FDateUpdate_C_, FTimeUpdate_C_, UpdateServerDateTime_, RowUpdateVersion_}

                ' The WHERE clause is built from the RowID constant and a @RowID placeholder, and
                ' that parameter is added by hand below. The Fields and Values arrays carry only
                ' the SET part.
                Cmd = SQL_Builder.Build_Update_Command(TableName_, Fields, Values, "(" & RowID & " = @RowID)")

                Cmd.Connection = Connection_
                Cmd.Transaction = Transaction_

                ' This parameter is added after the builder runs, so it must keep the exact name
                ' used in the WHERE text passed above.
                Cmd.Parameters.AddWithValue("@RowID", RowID_)

                Cmd.ExecuteNonQuery()

                ' As in Insert_, success means only that no exception was raised.
                IsUpdate = True

            Catch ex As System.Data.SqlClient.SqlException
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

            Return IsUpdate
        End Function

        ''' <summary>
        ''' Sets or clears the pointer from an asset to its latest operation row. Select_All and
        ''' Select_For_Depreciation join FA_AssetOperation through this column, so it decides which
        ''' operation's group, place, clerk, status, rates and values appear for the asset. -1
        ''' clears it to NULL, and no update stamps or version are touched.
        ''' </summary>
        Public Function Update_FA_AssetOperation_ID_Last(ByVal RowID_ As Int64, ByVal FA_AssetOperation_ID_Last_ As Object) As Boolean

            Dim IsUpdate As Boolean = False

            Dim Cmd As New SqlClient.SqlCommand

            Try
                'Now we want to make Null for them:
                If FA_AssetOperation_ID_Last_ = -1 Then FA_AssetOperation_ID_Last_ = DBNull.Value

                ' A single-column update; the same -1 to NULL rule as in Insert_ applies to the
                ' value.
                Dim Fields() As Object = {FA_AssetOperation_ID_Last}

                Dim Values() As Object = {FA_AssetOperation_ID_Last_}

                ' The update is limited to one row by RowID, in the same way as Update_.
                Cmd = SQL_Builder.Build_Update_Command(TableName_, Fields, Values, "(" & RowID & " = @RowID)")

                Cmd.Connection = Connection_
                Cmd.Transaction = Transaction_

                Cmd.Parameters.AddWithValue("@RowID", RowID_)

                Cmd.ExecuteNonQuery()

                IsUpdate = True

            Catch ex As System.Data.SqlClient.SqlException
                With Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Update_FA_AssetOperation_ID_Last"
                End With
            Catch ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Update_FA_AssetOperation_ID_Last"
                End With
            Finally
                Cmd.Dispose()
            End Try

            Return IsUpdate
        End Function


        ''' <summary>
        ''' Changes only the name, code, sort code and old plaque, without touching the update
        ''' stamps or RowUpdateVersion. It is a smaller write than Update_ for the same row.
        ''' </summary>
        Public Function Update_RowName(ByVal RowID_ As Int64, ByVal RowName_ As String, ByVal RowCode_ As String, ByVal OldPlaque_ As String) As Boolean

            Dim IsUpdate As Boolean = False

            Dim Cmd As New SqlClient.SqlCommand

            Try
                ' RowCodeSort must be recomputed here as well, because RowCode is among the
                ' columns being written.
                Dim RowCodeSort_ = GetRowCodeSort(RowCode_, 10)

                Dim Fields() As Object = {RowName, RowCode, RowCodeSort, OldPlaque}

                Dim Values() As Object = {RowName_, RowCode_, RowCodeSort_, OldPlaque_}

                ' The WHERE text and the @RowID parameter follow the same pattern as Update_.
                Cmd = SQL_Builder.Build_Update_Command(TableName_, Fields, Values, "(" & RowID & " = @RowID)")

                Cmd.Connection = Connection_
                Cmd.Transaction = Transaction_

                Cmd.Parameters.AddWithValue("@RowID", RowID_)

                Cmd.ExecuteNonQuery()

                IsUpdate = True

            Catch ex As System.Data.SqlClient.SqlException
                With Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Update_RowCode"
                End With
            Catch ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Update_RowCode"
                End With
            Finally
                Cmd.Dispose()
            End Try

            Return IsUpdate
        End Function

        ''' <summary>
        ''' Deletes the row with this RowID on the caller's connection and transaction. It runs no
        ''' checks of its own; CanDelete holds the checks for operations and child assets.
        ''' </summary>
        Public Function Delete_(ByVal RowID_ As Int64) As Boolean

            Dim IsDelete As Boolean = False

            Dim Cmd As New SqlClient.SqlCommand

            Try

                Dim Fields() As Object = {RowID}

                Dim Values() As Object = {RowID_}

                ' Here the RowID pair is passed to the builder as the condition, and no parameter
                ' is added afterwards, so the builder supplies the value.
                Cmd = SQL_Builder.Build_Delete_Command(TableName_, Fields, Values)

                Cmd.Connection = Connection_
                Cmd.Transaction = Transaction_

                ' Deleting a RowID that does not exist still returns True, because the
                ' affected-row count is not read.
                Cmd.ExecuteNonQuery()

                IsDelete = True

            Catch ex As System.Data.SqlClient.SqlException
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

            Return IsDelete
        End Function
#End Region

#Region "Select"

        ''' <summary>
        ''' Returns every column of one row as a DataTable, or an empty table when nothing matches.
        ''' CanEdit and CanDelete rely on Rows.Count = 0 to detect a missing row. Unlike the write
        ''' methods, errors are rethrown after being recorded in Err_.
        ''' </summary>
        Public Function Select_By_RowID(ByVal RowID_ As Int64) As DataTable

            Dim ds As New DataSet
            Dim da As New SqlClient.SqlDataAdapter
            ' This is a separate connection from CnString that is opened and closed within this
            ' call.
            Dim CnSelect As New SqlClient.SqlConnection(CnString)
            Dim Cmd As New SqlClient.SqlCommand

            Try
                CnSelect.Open()

                ' Only the WHERE text is given, and @RowID is added below on the returned command.
                Cmd = SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")

                Cmd.Connection = CnSelect
                Cmd.Parameters.AddWithValue("@RowID", RowID_)

                da.SelectCommand = Cmd

                da.Fill(ds)

            Catch ex As System.Data.SqlClient.SqlException
                With Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Select_By_RowID"
                End With
                ' A bare Throw keeps the original exception and stack trace, so callers such as
                ' CanEdit see the database error itself.
                Throw
            Catch ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Select_By_RowID"
                End With
                Throw
            Finally
                Cmd.Dispose()
                da.Dispose()
                If CnSelect.State = ConnectionState.Open Then CnSelect.Close()
            End Try

            ' Fill creates at least one table even when no rows match, so Tables(0) exists
            ' whenever execution reaches this line.
            Return ds.Tables(0)
        End Function


        ''' <summary>
        ''' Lists the current company's assets of one asset type, each joined with its latest
        ''' operation and with lookup captions and codes. The inner query Sql1 applies the
        ''' structured filters, and the outer query wraps it as Q so that Where_ can filter on its
        ''' computed column aliases. For every Int64 or Integer filter except the asset type, -1
        ''' means "no filter". Errors are recorded and then rethrown.
        ''' </summary>
        Public Function Select_All(ByVal IsActive_ As Enums.IsActive, ByVal FA_Fix_AssetType_ID_ As Integer, ByVal FA_Asset_ID_ As Int64 _
                                   , ByVal GN_Person_GN_Fix_PersonType_ID_ As Int64, ByVal FA_AssetGroup_ID_ As Int64, ByVal FA_AssetPlace_ID_ As Int64, ByVal FA_AssetClerk_ID_ As Int64 _
                                   , ByVal FA_Fix_AssetOperationType_ID_ As Integer _
                                   , ByVal FA_Fix_MethodsOfDepreciation_ID_ As Integer _
                                   , ByVal FA_Fix_MethodsOfAssetCreation_ID_ As Integer _
                                   , ByVal FDate_FieldName_ As String, ByVal FDate_1_ As String, ByVal FDate_2_ As String _
                                   , ByVal DocNo_FieldName_ As String, ByVal DocNo_1_ As String, ByVal DocNo_2_ As String _
                                   , ByVal SearchDocs_ As Enums.SearchDocs, ByVal Where_ As String) As DataTable

            Dim ds As New DataSet
            Dim da As New SqlClient.SqlDataAdapter
            Dim CnSelect As New SqlClient.SqlConnection(CnString)
            Dim Cmd As New SqlClient.SqlCommand

            Try

                'IsActive
                '-----------------------------------
                Dim WHERE_IsActive As String = ""
                ' Produces a fragment that starts with "and", or an empty string for All. It is
                ' appended after the other conditions, which always follow WHERE (1=1), so it
                ' never opens the clause.
                Select Case IsActive_
                    Case Enums.IsActive.All
                        WHERE_IsActive = ""
                    Case Enums.IsActive.True_Only
                        WHERE_IsActive = "and (A.IsActive=1)"
                    Case Enums.IsActive.False_Only
                        WHERE_IsActive = "and (A.IsActive=0)"
                End Select

                'SqlText
                '-----------------------------------
                Dim Sql1 As String = ""

                ' The AO columns come from the latest operation only. An asset whose
                ' FA_AssetOperation_ID_Last is NULL still appears because of the LEFT JOIN, with
                ' these columns NULL.
                Sql1 &= "SELECT A.*" & vbCrLf
                Sql1 &= ",AO.CostOfTheAsset" & vbCrLf
                Sql1 &= ",AO.AssetResidualValue" & vbCrLf
                Sql1 &= ",AO.DepreciationRate" & vbCrLf
                Sql1 &= ",AO.AccumulatedDepreciation" & vbCrLf
                Sql1 &= ",AO.BookValueOfAsset" & vbCrLf

                Sql1 &= ",AG.FullRowCode AS FA_AssetGroup_ID_C" & vbCrLf
                Sql1 &= ",AG.FullRowName AS FA_AssetGroup_ID_N" & vbCrLf
                Sql1 &= ",AP.FullRowCode AS FA_AssetPlace_ID_C" & vbCrLf
                Sql1 &= ",AP.FullRowName AS FA_AssetPlace_ID_N" & vbCrLf
                Sql1 &= ",FMOAC.Caption AS FA_Fix_MethodsOfAssetCreation_ID_N" & vbCrLf
                Sql1 &= ",FMOD.Caption AS FA_Fix_MethodsOfDepreciation_ID_N" & vbCrLf
                Sql1 &= ",FAS.Caption AS FA_Fix_AssetStatus_ID_N" & vbCrLf

                Sql1 &= ",PFPT_AC.RowCode AS GN_Person_GN_Fix_PersonType_ID_AC_C" & vbCrLf
                Sql1 &= ",P_AC.RowName AS GN_Person_GN_Fix_PersonType_ID_AC_N" & vbCrLf
                Sql1 &= ",PFPT.RowCode AS GN_Person_GN_Fix_PersonType_ID_C" & vbCrLf
                Sql1 &= ",P.RowName AS GN_Person_GN_Fix_PersonType_ID_N" & vbCrLf

                Sql1 &= ",FAOT.Caption AS FA_Fix_AssetOperationType_ID_N" & vbCrLf

                Sql1 &= ",U1.RowName AS InsertedBy_N" & vbCrLf
                Sql1 &= ",U2.RowName AS UpdatedBy_N" & vbCrLf


                Sql1 &= "FROM FA_Asset A " & vbCrLf

                ' Every operation-based join and filter below goes through this single
                ' latest-operation row, not through the asset's full operation history.
                Sql1 &= "LEFT JOIN FA_AssetOperation AO ON A.FA_AssetOperation_ID_Last = AO.RowID" & vbCrLf
                Sql1 &= "LEFT JOIN FA_Fix_AssetOperationType FAOT ON AO.FA_Fix_AssetOperationType_ID = FAOT.RowID" & vbCrLf
                ' Group, place, depreciation method, status and clerk are all read from the latest
                ' operation, so after a new operation changes the pointer, the asset is listed
                ' under the new group and place.
                Sql1 &= "LEFT JOIN FA_AssetGroup AG ON AO.FA_AssetGroup_ID = AG.RowID" & vbCrLf
                Sql1 &= "LEFT JOIN FA_AssetPlace AP ON AO.FA_AssetPlace_ID = AP.RowID" & vbCrLf
                Sql1 &= "LEFT JOIN FA_Fix_MethodsOfAssetCreation FMOAC ON A.FA_Fix_MethodsOfAssetCreation_ID = FMOAC.RowID" & vbCrLf
                Sql1 &= "LEFT JOIN FA_Fix_MethodsOfDepreciation FMOD ON AO.FA_Fix_MethodsOfDepreciation_ID = FMOD.RowID" & vbCrLf
                Sql1 &= "LEFT JOIN FA_Fix_AssetStatus FAS ON AO.FA_Fix_AssetStatus_ID = FAS.RowID" & vbCrLf

                ' Two separate chains of person joins are used. PFPT_AC and P_AC resolve the
                ' clerk's person through FA_AssetClerk, while PFPT and P resolve the person stored
                ' directly on the operation. The _AC aliases keep the two sets of output columns
                ' apart.
                Sql1 &= "LEFT JOIN FA_AssetClerk AC ON AO.FA_AssetClerk_ID = AC.RowID" & vbCrLf
                Sql1 &= "LEFT JOIN GN_Person_GN_Fix_PersonType PFPT_AC ON AC.GN_Person_GN_Fix_PersonType_ID = PFPT_AC.RowID" & vbCrLf
                Sql1 &= "LEFT JOIN GN_Person P_AC ON PFPT_AC.GN_Person_ID = P_AC.RowID" & vbCrLf

                ' This is the person on the operation itself, which is also what the
                ' GN_Person_GN_Fix_PersonType_ID_ filter compares against.
                Sql1 &= "LEFT JOIN GN_Person_GN_Fix_PersonType PFPT ON AO.GN_Person_GN_Fix_PersonType_ID = PFPT.RowID" & vbCrLf
                Sql1 &= "LEFT JOIN GN_Person P ON PFPT.GN_Person_ID = P.RowID" & vbCrLf

                Sql1 &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
                Sql1 &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf

                Sql1 &= "WHERE (1=1)" & vbCrLf

                ' Company and asset type are always applied. Unlike the other ID filters, the
                ' asset type has no -1 "all" case, so -1 matches only rows whose type is -1.
                Sql1 &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                Sql1 &= "AND (A.FA_Fix_AssetType_ID = @FA_Fix_AssetType_ID)" & vbCrLf

                ' Example: with FA_Asset_ID_ = -1 no parent condition is added, so top-level
                ' assets and child assets are both listed; with 25 only the children of asset 25
                ' are listed. The same -1 rule applies to each filter down to the operation type.
                If FA_Asset_ID_ <> -1 Then
                    Sql1 &= "AND (A.FA_Asset_ID = @FA_Asset_ID)" & vbCrLf
                End If

                If FA_Fix_MethodsOfAssetCreation_ID_ <> -1 Then
                    Sql1 &= "AND (A.FA_Fix_MethodsOfAssetCreation_ID = @FA_Fix_MethodsOfAssetCreation_ID)" & vbCrLf
                End If

                If FA_AssetGroup_ID_ <> -1 Then
                    Sql1 &= "AND (AO.FA_AssetGroup_ID = @FA_AssetGroup_ID)" & vbCrLf
                End If

                If FA_AssetPlace_ID_ <> -1 Then
                    Sql1 &= "AND (AO.FA_AssetPlace_ID = @FA_AssetPlace_ID)" & vbCrLf
                End If

                If FA_AssetClerk_ID_ <> -1 Then
                    Sql1 &= "AND (AO.FA_AssetClerk_ID = @FA_AssetClerk_ID)" & vbCrLf
                End If


                If GN_Person_GN_Fix_PersonType_ID_ <> -1 Then
                    Sql1 &= "AND (AO.GN_Person_GN_Fix_PersonType_ID = @GN_Person_GN_Fix_PersonType_ID)" & vbCrLf
                End If

                If FA_Fix_MethodsOfDepreciation_ID_ <> -1 Then
                    Sql1 &= "AND (AO.FA_Fix_MethodsOfDepreciation_ID = @FA_Fix_MethodsOfDepreciation_ID)" & vbCrLf
                End If

                If FA_Fix_AssetOperationType_ID_ <> -1 Then
                    Sql1 &= "AND (AO.FA_Fix_AssetOperationType_ID = @FA_Fix_AssetOperationType_ID)" & vbCrLf
                End If


                ' The field name goes into the text as given, while the bounds are passed as
                ' parameters. BETWEEN includes both ends, so FDate_1 = FDate_2 selects that single
                ' value. The chosen field must be a column visible inside Sql1, usually prefixed
                ' with A. or AO.
                Select Case SearchDocs_
                    Case Enums.SearchDocs.FDate
                        Sql1 &= "AND (" & FDate_FieldName_ & " BETWEEN @FDate_1 AND @FDate_2 )" & vbCrLf
                    Case Enums.SearchDocs.DocNo
                        Sql1 &= "AND (" & DocNo_FieldName_ & " BETWEEN @DocNo_1 AND @DocNo_2 )" & vbCrLf
                    ' With Custome no range is added, and the caller is expected to put any
                    ' condition into Where_.
                    Case Enums.SearchDocs.Custome
                        'Nothing is Added
                End Select

                ' Placed last so it is joined by its own leading "and".
                Sql1 &= WHERE_IsActive & vbCrLf


                Dim Sql As String = ""
                ' The whole batch reads uncommitted data, so the list can include rows from
                ' transactions that have not finished.
                Sql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf

                Sql &= "SELECT * FROM " & vbCrLf
                ' Wrapping the query as derived table Q lets Where_ refer to aliases such as
                ' FA_AssetGroup_ID_N or BookValueOfAsset, which are not usable inside Sql1's own
                ' WHERE.
                Sql &= "(" & Sql1 & ")Q" & vbCrLf

                Sql &= "WHERE (1=1) " & vbCrLf
                ' Where_ is inserted as raw text after WHERE (1=1), so it must be empty or begin
                ' with AND or OR and use the column names of Q.
                Sql &= Where_ & vbCrLf
                Sql &= "" & vbCrLf

                'Execute
                '-----------------------------------
                CnSelect.Open()

                ' The command is built by hand here instead of through SQL_Builder, because the
                ' SQL text is assembled above.
                Cmd.Connection = CnSelect
                Cmd.CommandType = CommandType.Text
                Cmd.CommandText = Sql

                ' Every parameter is added, even when its condition was left out of the text, so
                ' the parameter list does not depend on which filters are active.
                With Cmd
                    .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@FA_Fix_AssetType_ID", FA_Fix_AssetType_ID_)

                    .Parameters.AddWithValue("@FA_Asset_ID", FA_Asset_ID_)

                    .Parameters.AddWithValue("@FA_AssetGroup_ID", FA_AssetGroup_ID_)
                    .Parameters.AddWithValue("@FA_AssetPlace_ID", FA_AssetPlace_ID_)
                    .Parameters.AddWithValue("@FA_AssetClerk_ID", FA_AssetClerk_ID_)

                    .Parameters.AddWithValue("@GN_Person_GN_Fix_PersonType_ID", GN_Person_GN_Fix_PersonType_ID_)

                    .Parameters.AddWithValue("@FA_Fix_MethodsOfDepreciation_ID", FA_Fix_MethodsOfDepreciation_ID_)
                    .Parameters.AddWithValue("@FA_Fix_MethodsOfAssetCreation_ID", FA_Fix_MethodsOfAssetCreation_ID_)
                    .Parameters.AddWithValue("@FA_Fix_AssetOperationType_ID", FA_Fix_AssetOperationType_ID_)

                    .Parameters.AddWithValue("@FDate_1", FDate_1_)
                    .Parameters.AddWithValue("@FDate_2", FDate_2_)

                    .Parameters.AddWithValue("@DocNo_1", DocNo_1_)
                    .Parameters.AddWithValue("@DocNo_2", DocNo_2_)
                End With

                da.SelectCommand = Cmd
                da.Fill(ds)

            Catch ex As System.Data.SqlClient.SqlException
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
                Cmd.Dispose()
                da.Dispose()
                If CnSelect.State = ConnectionState.Open Then CnSelect.Close()
            End Try

            ' The result is one table with all A columns plus the aliased lookup and operation
            ' columns.
            Return ds.Tables(0)
        End Function

        ''' <summary>
        ''' Lists the company's assets that are due for depreciation. An asset qualifies when its
        ''' latest operation has status ID 1 and its exploitation start date is on or before the end
        ''' of the current financial year. It returns both the rate on the latest operation and the
        ''' group's default method and rate, so the caller can choose between them. The -1 rule for
        ''' the group filter and the Where_ wrapping work as in Select_All.
        ''' </summary>
        Public Function Select_For_Depreciation(ByVal IsActive_ As Enums.IsActive, ByVal FA_AssetGroup_ID_ As Int64, ByVal Where_ As String) As DataTable

            Dim ds As New DataSet
            Dim da As New SqlClient.SqlDataAdapter
            Dim CnSelect As New SqlClient.SqlConnection(CnString)
            Dim Cmd As New SqlClient.SqlCommand

            Try

                'IsActive
                '-----------------------------------
                Dim WHERE_IsActive As String = ""
                Select Case IsActive_
                    Case Enums.IsActive.All
                        WHERE_IsActive = ""
                    Case Enums.IsActive.True_Only
                        WHERE_IsActive = "and (A.IsActive=1)"
                    Case Enums.IsActive.False_Only
                        WHERE_IsActive = "and (A.IsActive=0)"
                End Select

                'SqlText
                '-----------------------------------
                Dim Sql1 As String = ""

                ' Only A.* and a few extra columns are returned. The purchase value and
                ' accumulated figures that Select_All reads from AO are not selected here.
                Sql1 &= "SELECT A.*" & vbCrLf

                Sql1 &= ",AO.FA_Fix_AssetStatus_ID" & vbCrLf

                Sql1 &= ",AG.RowCode AS FA_AssetGroup_ID_C" & vbCrLf
                Sql1 &= ",AG.RowName AS FA_AssetGroup_ID_N" & vbCrLf

                ' FMOD_1 columns come from the latest operation's own method and rate.
                Sql1 &= ",FMOD_1.Caption AS FMOD_1_FA_Fix_MethodsOfDepreciation_ID_N" & vbCrLf
                Sql1 &= ",AO.DepreciationRate AS FMOD_1_DepreciationRate" & vbCrLf

                ' FMOD_2 columns come from the group's default method and DefaultDepreciationRate.
                ' The group itself is the one on the latest operation.
                Sql1 &= ",FMOD_2.Caption AS FMOD_2_FA_Fix_MethodsOfDepreciation_ID_N" & vbCrLf
                Sql1 &= ",AG.DefaultDepreciationRate AS FMOD_2_DepreciationRate" & vbCrLf

                Sql1 &= ",U1.RowName AS InsertedBy_N" & vbCrLf
                Sql1 &= ",U2.RowName AS UpdatedBy_N" & vbCrLf


                Sql1 &= "FROM FA_Asset A " & vbCrLf

                ' Because the WHERE below tests an AO column, an asset without a latest operation
                ' gives NULL, fails that test and is left out, even though this is a LEFT JOIN.
                Sql1 &= "LEFT JOIN FA_AssetOperation AO ON A.FA_AssetOperation_ID_Last = AO.RowID" & vbCrLf

                Sql1 &= "LEFT JOIN FA_Fix_MethodsOfDepreciation FMOD_1 ON AO.FA_Fix_MethodsOfDepreciation_ID = FMOD_1.RowID" & vbCrLf

                Sql1 &= "LEFT JOIN FA_AssetGroup AG ON AO.FA_AssetGroup_ID = AG.RowID" & vbCrLf

                ' The group's default method is joined through AG, so it stays NULL when the
                ' latest operation has no group.
                Sql1 &= "LEFT JOIN FA_Fix_MethodsOfDepreciation FMOD_2 ON AG.FA_Fix_MethodsOfDepreciation_ID = FMOD_2.RowID" & vbCrLf


                Sql1 &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
                Sql1 &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf

                Sql1 &= "WHERE (1=1)" & vbCrLf

                Sql1 &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                ' The status is fixed at ID 1 in the text and is not passed as a parameter.
                Sql1 &= "AND (AO.FA_Fix_AssetStatus_ID = 1)" & vbCrLf

                ' This compares the stored date strings with the financial-year end date passed
                ' below.
                Sql1 &= "AND (A.FDateStartExploitation <= @FDateStartExploitation)" & vbCrLf

                ' Example: FA_AssetGroup_ID_ = -1 keeps all groups, and 12 keeps only assets whose
                ' latest operation is in group 12.
                If FA_AssetGroup_ID_ <> -1 Then
                    Sql1 &= "AND (AO.FA_AssetGroup_ID = @FA_AssetGroup_ID)" & vbCrLf
                End If

                Sql1 &= "" & vbCrLf
                Sql1 &= WHERE_IsActive & vbCrLf

                Dim Sql As String = ""
                Sql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf

                Sql &= "SELECT * FROM " & vbCrLf
                ' As in Select_All, the derived table Q lets Where_ filter on the aliased columns.
                Sql &= "(" & Sql1 & ")Q" & vbCrLf

                Sql &= "WHERE (1=1) " & vbCrLf
                ' Where_ is raw text after WHERE (1=1), so it must be empty or start with AND or
                ' OR.
                Sql &= Where_ & vbCrLf
                Sql &= "" & vbCrLf

                'Execute
                '-----------------------------------
                CnSelect.Open()

                Cmd.Connection = CnSelect
                Cmd.CommandType = CommandType.Text
                Cmd.CommandText = Sql

                With Cmd
                    .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)

                    .Parameters.AddWithValue("@FA_AssetGroup_ID", FA_AssetGroup_ID_)

                    ' The cutoff comes from the current financial year in the session, not from
                    ' the caller, so the result depends on which year is selected.
                    .Parameters.AddWithValue("@FDateStartExploitation", CurrentFinancialYearInfo_.FDateEnd)
                End With

                da.SelectCommand = Cmd
                da.Fill(ds)

            Catch ex As System.Data.SqlClient.SqlException
                With Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Select_For_Depreciation"
                End With
                Throw
            Catch ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Select_For_Depreciation"
                End With
                Throw
            Finally
                Cmd.Dispose()
                da.Dispose()
                If CnSelect.State = ConnectionState.Open Then CnSelect.Close()
            End Try

            Return ds.Tables(0)
        End Function
#End Region

#Region "IsUnique"

        ''' <summary>
        ''' Returns True when no other asset of the current company with the same parent has this
        ''' code. Siblings share a parent, and top-level assets are compared only with other
        ''' top-level assets. A match on the code as given or on either of its GetFarsi or GetArabic
        ''' variants counts as a duplicate. On any error it returns False, so a failure reads as
        ''' "not unique".
        ''' </summary>
        Public Function IsUnique_RowCode(ByVal RowCode_ As String, ByVal RowID_ As Int64, ByVal FA_Asset_ID_ As Int64) As Boolean
            'جهت کنترل تکراری نبودن کد
            Dim IsUnique As Boolean = False

            Dim CnSelect As New SqlClient.SqlConnection(CnString)
            Dim Cmd As New SqlClient.SqlCommand

            Try

                Dim Sql As String = ""

                Sql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                Sql &= "SELECT COUNT(*) " & vbCrLf
                Sql &= "FROM FA_Asset A" & vbCrLf
                Sql &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf


                ' -1 selects top-level assets, where FA_Asset_ID is NULL. "= @FA_Asset_ID" cannot
                ' be used for them, because NULL never compares equal.
                If FA_Asset_ID_ = -1 Then
                    Sql &= "AND (A.FA_Asset_ID IS NULL)" & vbCrLf
                Else
                    Sql &= "AND (A.FA_Asset_ID = @FA_Asset_ID)" & vbCrLf
                End If

                ' Three spellings are checked, so a code typed with one character variant still
                ' collides with the same code stored in another.
                Sql &= "AND ((A.RowCode = @RowCode)" & vbCrLf
                Sql &= "OR (A.RowCode = @RowCode_Farsi)" & vbCrLf
                Sql &= "OR (A.RowCode = @RowCode_Arabic))" & vbCrLf

                ' The row being edited is excluded. For a new row, the caller passes a RowID that
                ' no row has, so nothing is excluded.
                Sql &= "AND (A.RowID <> @RowID)" & vbCrLf
                Sql &= "" & vbCrLf


                'Execute
                '-----------------------------------
                CnSelect.Open()

                Cmd.Connection = CnSelect
                ' CommandTimeout is in seconds, so this query may run for up to 2000 seconds
                ' before it times out.
                Cmd.CommandTimeout = 2000
                Cmd.CommandType = CommandType.Text
                Cmd.CommandText = Sql

                With Cmd
                    .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@RowCode", RowCode_)

                    ' These two parameters are produced from the same RowCode_ by the library's
                    ' GetFarsi and GetArabic.
                    .Parameters.AddWithValue("@RowCode_Farsi", WelmeviaLibrary.WelmeviaValidation.Validating.GetFarsi(RowCode_))
                    .Parameters.AddWithValue("@RowCode_Arabic", WelmeviaLibrary.WelmeviaValidation.Validating.GetArabic(RowCode_))

                    .Parameters.AddWithValue("@RowID", RowID_)

                    .Parameters.AddWithValue("@FA_Asset_ID", FA_Asset_ID_)
                End With

                ' Example: editing RowID 7 to code "A1" while RowID 9 under the same parent
                ' already has "A1" gives Count = 1 and IsUnique = False. Count = 0 gives True.
                Dim Count As Int64 = GetNumericValue(Cmd.ExecuteScalar, Decimal.Zero)

                If Count = 0 Then
                    IsUnique = True
                Else
                    IsUnique = False
                End If


            Catch ex As System.Data.SqlClient.SqlException
                With Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "IsUnique_RowCode"
                End With

            Catch ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "IsUnique_RowCode"
                End With

            Finally
                Cmd = Nothing

                If CnSelect.State = ConnectionState.Open Then CnSelect.Close()
            End Try

            ' Stays False if an exception was caught before the count was read.
            Return IsUnique
        End Function

#End Region

#Region "Get"
        ''' <summary>
        ''' Reads the pointer to the asset's latest operation. The result is -1 when the column is
        ''' NULL, when no row matches, or when an error is caught, which is the same -1 "none"
        ''' convention that Update_FA_AssetOperation_ID_Last converts to NULL.
        ''' </summary>
        Public Function Get_FA_AssetOperation_ID_Last(ByVal RowID_ As Int64) As Int64
            Dim Get_FA_AssetOperation_ID_Last_ As Int64 = -1

            Dim CnSelect As New SqlClient.SqlConnection(CnString)
            Dim Cmd As New SqlClient.SqlCommand

            Try

                Dim Sql As String = ""
                Sql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                Sql &= "SELECT A.FA_AssetOperation_ID_Last " & vbCrLf
                Sql &= "FROM FA_Asset A" & vbCrLf
                Sql &= "WHERE (A.RowID = @RowID)" & vbCrLf
                Sql &= "" & vbCrLf


                'Execute
                '-----------------------------------
                CnSelect.Open()

                Cmd.Connection = CnSelect
                Cmd.CommandTimeout = 2000
                Cmd.CommandType = CommandType.Text
                Cmd.CommandText = Sql

                Cmd.Parameters.AddWithValue("@RowID", RowID_)

                ' Decimal.MinusOne is the fallback passed to GetNumericValue, which keeps -1 as
                ' the "no operation" value.
                Get_FA_AssetOperation_ID_Last_ = GetNumericValue(Cmd.ExecuteScalar, Decimal.MinusOne)

            Catch ex As System.Data.SqlClient.SqlException
                With Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Get_FA_AssetOperation_ID_Last"
                End With
            Catch ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Get_FA_AssetOperation_ID_Last"
                End With
            Finally
                Cmd = Nothing
                If CnSelect.State = ConnectionState.Open Then CnSelect.Close()
            End Try

            Return Get_FA_AssetOperation_ID_Last_
        End Function

        ''' <summary>
        ''' Reads the parent asset ID for a row. It returns -1 when the parent is NULL, the row is
        ''' missing, or an error occurs, so the result can be passed straight back to Insert_ or
        ''' IsUnique_RowCode, which treat -1 as "no parent".
        ''' </summary>
        Public Function Get_FA_Asset_ID(ByVal RowID_ As Int64) As Int64
            Dim Get_FA_Asset_ID_ As Int64 = -1

            Dim CnSelect As New SqlClient.SqlConnection(CnString)
            Dim Cmd As New SqlClient.SqlCommand

            Try

                Dim Sql As String = ""
                Sql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                Sql &= "SELECT A.FA_Asset_ID " & vbCrLf
                Sql &= "FROM FA_Asset A" & vbCrLf
                Sql &= "WHERE (A.RowID = @RowID)" & vbCrLf
                Sql &= "" & vbCrLf


                'Execute
                '-----------------------------------
                CnSelect.Open()

                Cmd.Connection = CnSelect
                Cmd.CommandTimeout = 2000
                Cmd.CommandType = CommandType.Text
                Cmd.CommandText = Sql

                Cmd.Parameters.AddWithValue("@RowID", RowID_)

                ' A NULL parent comes back as -1 because of the MinusOne fallback.
                Get_FA_Asset_ID_ = GetNumericValue(Cmd.ExecuteScalar, Decimal.MinusOne)

            Catch ex As System.Data.SqlClient.SqlException
                With Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Get_FA_Asset_ID"
                End With
            Catch ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Get_FA_Asset_ID"
                End With
            Finally
                Cmd = Nothing
                If CnSelect.State = ConnectionState.Open Then CnSelect.Close()
            End Try

            Return Get_FA_Asset_ID_
        End Function

        ''' <summary>
        ''' Reads the stored exploitation start date string. The result is an empty string when the
        ''' value is NULL, the row is missing, or an error is caught.
        ''' </summary>
        Public Function Get_FDateStartExploitation(ByVal RowID_ As Int64) As String
            Dim Get_FDateStartExploitation_ As String = ""

            Dim CnSelect As New SqlClient.SqlConnection(CnString)
            Dim Cmd As New SqlClient.SqlCommand

            Try

                Dim Sql As String = ""
                Sql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                Sql &= "SELECT A.FDateStartExploitation " & vbCrLf
                Sql &= "FROM FA_Asset A" & vbCrLf
                Sql &= "WHERE (A.RowID = @RowID)" & vbCrLf
                Sql &= "" & vbCrLf


                'Execute
                '-----------------------------------
                CnSelect.Open()

                Cmd.Connection = CnSelect
                Cmd.CommandTimeout = 2000
                Cmd.CommandType = CommandType.Text
                Cmd.CommandText = Sql

                Cmd.Parameters.AddWithValue("@RowID", RowID_)

                ' The empty string is the fallback when the scalar has no value.
                Get_FDateStartExploitation_ = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(Cmd.ExecuteScalar, "")

            Catch ex As System.Data.SqlClient.SqlException
                With Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Get_FDateStartExploitation"
                End With
            Catch ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Get_FDateStartExploitation"
                End With
            Finally
                Cmd = Nothing
                If CnSelect.State = ConnectionState.Open Then CnSelect.Close()
            End Try

            Return Get_FDateStartExploitation_
        End Function

        ''' <summary>
        ''' Counts the assets whose parent is the given ID, which is the number of direct children.
        ''' CanDelete uses a count above 0 to block deletion. The result is 0 on error, which reads
        ''' the same as "no children".
        ''' </summary>
        Public Function Get_COUNT_RowID(ByVal FA_Asset_ID_ As Int64) As Int32
            Dim Get_COUNT_RowID_ As Int32 = 0

            Dim CnSelect As New SqlClient.SqlConnection(CnString)
            Dim Cmd As New SqlClient.SqlCommand

            Try

                Dim Sql As String = ""
                Sql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                Sql &= "SELECT COUNT(*) " & vbCrLf
                Sql &= "FROM FA_Asset A" & vbCrLf
                ' Only direct children are counted; grandchildren are not counted on their own.
                Sql &= "WHERE (A.FA_Asset_ID = @FA_Asset_ID)" & vbCrLf
                Sql &= "" & vbCrLf


                'Execute
                '-----------------------------------
                CnSelect.Open()

                Cmd.Connection = CnSelect
                Cmd.CommandTimeout = 2000
                Cmd.CommandType = CommandType.Text
                Cmd.CommandText = Sql

                Cmd.Parameters.AddWithValue("@FA_Asset_ID", FA_Asset_ID_)

                ' A COUNT(*) result is always a number, so the zero fallback matters only when no
                ' value is returned.
                Get_COUNT_RowID_ = GetNumericValue(Cmd.ExecuteScalar, Decimal.Zero)

            Catch ex As System.Data.SqlClient.SqlException
                With Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Get_COUNT_RowID"
                End With
            Catch ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Get_COUNT_RowID"
                End With
            Finally
                Cmd = Nothing
                If CnSelect.State = ConnectionState.Open Then CnSelect.Close()
            End Try

            Return Get_COUNT_RowID_
        End Function
#End Region

#Region "CanEdit-CanDelete"

        ''' <summary>
        ''' Decides whether the row may be edited and leaves the reason in Err_.ErrDesc when it may
        ''' not. It shows that message only when IsShowErrMsg_ is True. Database errors from
        ''' Select_By_RowID are not caught here and reach the caller as exceptions.
        ''' </summary>
        Public Function CanEdit(ByVal RowID_ As Int64, ByVal IsShowErrMsg_ As Boolean) As Boolean

            Dim CanEdit_ As Boolean = False
            ' Err_ is shared state, so it is cleared first to make sure any message left
            ' afterwards belongs to this check.
            Err_.ClearErr()

            ' Loads the full row only to test that it exists.
            Dim dt As DataTable = Select_By_RowID(RowID_)

            ' A missing row blocks editing and jumps straight to the exit block.
            If dt.Rows.Count = 0 Then
                Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
                GoTo Line_Exit
            End If

            Dim oFA_AssetOperation As New FA_AssetOperation
            ' Uses FA_AssetOperation.Get_COUNT_RowID with this asset's RowID. A result of 0 or 1
            ' allows editing, while 2 or more blocks it and sets the message about existing
            ' operations.
            If oFA_AssetOperation.Get_COUNT_RowID(RowID_) > 1 Then
                Err_.ErrDesc = "امکان ویرایش این دارایی وجود ندارد" & vbCrLf & vbCrLf _
                                & "این دارایی دارای عملیات می باشد و به همین دلیل امکان ویرایش ندارد"
                GoTo Line_Exit
            End If

            CanEdit_ = True
Line_Exit:
            ' Each blocking check jumps here with CanEdit_ still False, so the message is shown at
            ' most once.
            If CanEdit_ = False And IsShowErrMsg_ = True Then
                Err_.MsgErr()
            End If

            Return CanEdit_
        End Function

        ''' <summary>
        ''' Runs the same checks as CanEdit for a missing row and for existing operations, plus a
        ''' check for child assets. It leaves the reason in Err_ and shows it only when
        ''' IsShowErrMsg_ is True. Delete_ does not call this method, so callers must run it before
        ''' deleting.
        ''' </summary>
        Public Function CanDelete(ByVal RowID_ As Int64, ByVal IsShowErrMsg_ As Boolean) As Boolean

            Dim CanDelete_ As Boolean = False
            Err_.ClearErr()

            Dim dt As DataTable = Select_By_RowID(RowID_)

            If dt.Rows.Count = 0 Then
                Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
                GoTo Line_Exit
            End If

            Dim oFA_AssetOperation As New FA_AssetOperation
            If oFA_AssetOperation.Get_COUNT_RowID(RowID_) > 1 Then
                Err_.ErrDesc = "امکان حذف این دارایی وجود ندارد" & vbCrLf & vbCrLf _
                                & "این دارایی دارای عملیات می باشد و به همین دلیل امکان حذف ندارد"
                GoTo Line_Exit
            End If

            ' Example: if two assets have this RowID as their FA_Asset_ID, Get_COUNT_RowID returns
            ' 2 and deletion is blocked with the message about the asset having parts.
            If Get_COUNT_RowID(RowID_) > 0 Then
                Err_.ErrDesc = "امکان حذف این دارایی وجود ندارد" & vbCrLf & vbCrLf _
                                & "این دارایی دارای اجزاء می باشد و به همین دلیل امکان حذف ندارد"
                GoTo Line_Exit
            End If

            CanDelete_ = True
Line_Exit:
            ' Reached by every path. The message is shown only when a check failed and the caller
            ' asked for it.
            If CanDelete_ = False And IsShowErrMsg_ = True Then
                Err_.MsgErr()
            End If

            Return CanDelete_
        End Function

#End Region

    End Class
End Namespace
