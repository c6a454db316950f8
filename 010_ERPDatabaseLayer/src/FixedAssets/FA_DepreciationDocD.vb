Namespace FixedAssets
'------------------------------------------------------------------------------
Public Class FA_DepreciationDocD
    '-------------------------------------------------------------------
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.FixedAssets.FA_DepreciationDocD."
    '-------------------------------------------------------------------
    Public Const TableName_ As String = "FA_DepreciationDocD"
    '-------------------------------------------------------------------
    Public Const [RowID] As String = "RowID"
    ''' <summary>
    ''' Column-name constants for FA_DepreciationDocD. The Not Null tags mark columns the table
    ''' requires. Of those, Insert_ fills GN_Company_ID, InsertedBy, FDateInsert and FTimeInsert
    ''' itself instead of taking them from the caller.
    ''' </summary>
    Public Const [GN_Company_ID] As String = "GN_Company_ID"     'Not Null
    ''' <summary>
    ''' Links a detail row to its header document. Select_All filters on it, and Get_MAX_FDate joins
    ''' through it to the header's FDate.
    ''' </summary>
    Public Const [FA_DepreciationDocH_ID] As String = "FA_DepreciationDocH_ID"
    Public Const [FA_Asset_ID] As String = "FA_Asset_ID"
    ''' <summary>
    ''' Insert_ does not write this column. It is set afterwards through Update_FA_AssetOperation_ID
    ''' and read back by Get_FA_AssetOperation_ID, which CanDelete relies on.
    ''' </summary>
    Public Const [FA_AssetOperation_ID] As String = "FA_AssetOperation_ID"
    Public Const [Begin_BookValueOfAsset] As String = "Begin_BookValueOfAsset"
    Public Const [Begin_AccumulatedDepreciation] As String = "Begin_AccumulatedDepreciation"
    Public Const [DepreciationPrice] As String = "DepreciationPrice"
    Public Const [End_BookValueOfAsset] As String = "End_BookValueOfAsset"
    Public Const [End_AccumulatedDepreciation] As String = "End_AccumulatedDepreciation"
    Public Const [IsActive] As String = "IsActive"    'Not Null
    Public Const [RowDesc] As String = "RowDesc"
    '-------------------------------------------------------------------
    Public Const [InsertedBy] As String = "InsertedBy"    'Not Null
    Public Const [UpdatedBy] As String = "UpdatedBy"
    Public Const [FDateInsert] As String = "FDateInsert"    'Not Null
    Public Const [FDateUpdate] As String = "FDateUpdate"
    Public Const [FTimeInsert] As String = "FTimeInsert"    'Not Null
    Public Const [FTimeUpdate] As String = "FTimeUpdate"
    ''' <summary>
    ''' Update_ fills UpdateServerDateTime from the server's GETDATE(). FDateUpdate and FTimeUpdate
    ''' come from the values computed in the client process instead.
    ''' </summary>
    Public Const [InsertServerDateTime] As String = "InsertServerDateTime"
    Public Const [UpdateServerDateTime] As String = "UpdateServerDateTime"
    ''' <summary>
    ''' Update_ raises this counter by one in SQL on every call. Update_FA_AssetOperation_ID does
    ''' not touch it.
    ''' </summary>
    Public Const [RowUpdateVersion] As String = "RowUpdateVersion"    'Not Null
    Public Const [UniqueIdentifierValue] As String = "UniqueIdentifierValue"
    '-------------------------------------------------------------------
    Private Transaction_ As SqlClient.SqlTransaction
    ''' <summary>
    ''' Only the write methods use Transaction and Connection: Insert_, Update_,
    ''' Update_FA_AssetOperation_ID and Delete_. The read methods open their own connection from
    ''' CnString and ignore both.
    ''' </summary>
    Public Property Transaction() As SqlClient.SqlTransaction
        Get
            Return Transaction_
        End Get
        Set(ByVal Value As SqlClient.SqlTransaction)
            Transaction_ = Value
        End Set
    End Property
    Private Connection_ As SqlClient.SqlConnection
    Public Property Connection() As SqlClient.SqlConnection
        Get
            Return Connection_
        End Get
        Set(ByVal Value As SqlClient.SqlConnection)
            Connection_ = Value
        End Set
    End Property
    '-------------------------------------------------------------------
    Public Sub New(ByVal _Transaction As SqlClient.SqlTransaction, ByVal _Connection As SqlClient.SqlConnection)
        ' Binds this instance to a transaction and connection owned by the caller. The class
        ' assigns them to each write command but never opens, commits, rolls back or closes them.
        MyBase.New()
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub
    '-------------------------------------------------------------------
    Public Sub New()
        ' Leaves Connection_ and Transaction_ as Nothing. A write method then fails at
        ' ExecuteNonQuery with no connection and returns False, unless the properties are set
        ' first. The read methods do not use these fields.
        MyBase.New()
    End Sub
    '-------------------------------------------------------------------
    Public Function Insert_(ByVal FA_DepreciationDocH_ID_ As Long _
                           , ByVal FA_Asset_ID_ As Long _
                           , ByVal DepreciationPrice_ As Decimal _
                           , ByVal RowDesc_ As String _
                           , ByVal UniqueIdentifierValue_ As String _
                           ) As Boolean
        ' Inserts one detail row and reports success as a Boolean. Any exception is caught,
        ' recorded in the shared Err_ object and turned into a False return. Callers must
        ' therefore check the result rather than wait for an exception before rolling back
        ' Transaction_.
        Dim ReturnValue As Boolean = False
        Dim Cm As New SqlClient.SqlCommand
        Try
            '===============================================================
            Dim _GN_Company_ID As Integer = ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID
            Dim _InsertedBy As Integer = ERP_Common.PublicVariables.CurrentUserInfo_.RowID
            Dim _FDateInsert As String = WelmeviaLibrary.FarsiDate.strFarsiDate
            Dim _FTimeInsert As String = WelmeviaLibrary.Common.Common.MyFormatTime
            '===============================================================
            Dim ColumnsName() As String = {FA_DepreciationDocD.GN_Company_ID.ToString _
                                         , FA_DepreciationDocD.FA_DepreciationDocH_ID.ToString _
                                         , FA_DepreciationDocD.FA_Asset_ID.ToString _
                                         , FA_DepreciationDocD.DepreciationPrice.ToString _
                                         , FA_DepreciationDocD.RowDesc.ToString _
                                         , FA_DepreciationDocD.UniqueIdentifierValue.ToString _
                                         , FA_DepreciationDocD.InsertedBy.ToString _
                                         , FA_DepreciationDocD.FDateInsert.ToString _
                                         , FA_DepreciationDocD.FTimeInsert.ToString _
                                         }
            ' Keep this array aligned index-for-index with ColumnsName, since the two are passed
            ' side by side to the builder. For example, the fourth name, DepreciationPrice, sits
            ' opposite the fourth value, DepreciationPrice_.
            Dim ColumnsValue() As Object = {_GN_Company_ID _
                                          , FA_DepreciationDocH_ID_ _
                                          , FA_Asset_ID_ _
                                          , DepreciationPrice_ _
                                          , RowDesc_ _
                                          , UniqueIdentifierValue_ _
                                          , _InsertedBy _
                                          , _FDateInsert _
                                          , _FTimeInsert _
                                          }

            ' The builder's command replaces the empty command created at the top. The Finally
            ' block disposes whichever command Cm holds at that point.
            Cm = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Insert_Command(FA_DepreciationDocD.TableName_ _
                                                                    , ColumnsName _
                                                                    , ColumnsValue _
                                                                    )

            ' The command must carry the caller's transaction as well as its connection. ADO.NET
            ' refuses to execute a command on a connection with a pending local transaction unless
            ' the command's Transaction is that transaction.
            Cm.Connection = Connection_
            Cm.Transaction = Transaction_

            Cm.ExecuteNonQuery()
            ' Success means only that ExecuteNonQuery did not throw. The new row's RowID is not
            ' read back here.
            ReturnValue = True

        Catch ex As SqlClient.SqlException
            ' SQL errors record the VB Err number and the provider ErrorCode joined with a slash.
            ' The method name is appended to ClassFullName_ so the failing routine can be
            ' identified.
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Insert_"
            End With
        Catch ex As Exception
            ' Other exceptions record only the VB Err description and number, with the same
            ' routine naming.
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Insert_"
            End With
        Finally
            ' Disposing the command leaves Connection_ open, because the caller owns that
            ' connection.
            Cm.Dispose()
        End Try

        Return ReturnValue
    End Function
    '-------------------------------------------------------------------
    Public Function Update_(ByVal RowID_ As Long _
                           , ByVal RowDesc_ As String _
                           ) As Boolean
        ' Changes only RowDesc and the update audit columns of one row chosen by RowID. Like
        ' Insert_, it runs on Connection_ and Transaction_, and it turns any exception into False
        ' with the details in Err_.
        Dim ReturnValue As Boolean = False
        Dim Cm As New SqlClient.SqlCommand
        Try
            '===============================================================
            Dim _UpdatedBy As Integer = ERP_Common.PublicVariables.CurrentUserInfo_.RowID
            ' Date and time strings are computed in the process, as in Insert_. The server
            ' timestamp and the version counter are handled separately below.
            Dim _FDateUpdate As String = WelmeviaLibrary.FarsiDate.strFarsiDate
            Dim _FTimeUpdate As String = WelmeviaLibrary.Common.Common.MyFormatTime

            '---------------------------------------------------------------
            Dim _UpdateServerDateTime As String = "<<Sql_Keyword>> " & "GETDATE() "
            ' Unlike the other values, these two carry SQL expression text (GETDATE() and
            ' RowUpdateVersion + 1) behind the <<Sql_Keyword>> marker. How the builder treats that
            ' marker decides whether they run as SQL, so the prefix text must stay exactly as
            ' written.
            Dim _RowUpdateVersion As String = "<<Sql_Keyword>> " & "(" & FA_DepreciationDocD.RowUpdateVersion.ToString & " + 1) "
            '===============================================================
            Dim ColumnsName() As String = {FA_DepreciationDocD.RowDesc.ToString _
                                         , FA_DepreciationDocD.UpdatedBy.ToString _
                                         , FA_DepreciationDocD.FDateUpdate.ToString _
                                         , FA_DepreciationDocD.FTimeUpdate.ToString _
                                         , FA_DepreciationDocD.UpdateServerDateTime.ToString _
                                         , FA_DepreciationDocD.RowUpdateVersion.ToString _
                                         }
            ' Same positional pairing as in Insert_: for example, _UpdateServerDateTime is fifth
            ' here and UpdateServerDateTime is fifth in ColumnsName.
            Dim ColumnsValue() As Object = {RowDesc_ _
                                          , _UpdatedBy _
                                          , _FDateUpdate _
                                          , _FTimeUpdate _
                                          , _UpdateServerDateTime _
                                          , _RowUpdateVersion _
                                          }

            ' The WHERE text names @RowID instead of concatenating RowID_. The parameter is added
            ' to the returned command below; without it, execution fails because the variable is
            ' undeclared.
            Cm = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Update_Command(FA_DepreciationDocD.TableName_ _
                                                                    , ColumnsName _
                                                                    , ColumnsValue _
                                                                    , "(RowID = @RowID)" _
                                                                    )

            ' Attached to the caller's connection and transaction for the same reason as in
            ' Insert_.
            Cm.Connection = Connection_
            Cm.Transaction = Transaction_

            '===============================================================
            Cm.Parameters.AddWithValue("@RowID", RowID_)
            '===============================================================
            Cm.ExecuteNonQuery()
            ' True does not mean a row changed. A RowID that matches nothing still executes
            ' without error and returns True.
            ReturnValue = True

        Catch ex As SqlClient.SqlException
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Update_"
            End With
        Catch ex As Exception
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Update_"
            End With
        Finally
            Cm.Dispose()
        End Try

        Return ReturnValue
    End Function
    '-------------------------------------------------------------------
    Public Function Update_FA_AssetOperation_ID(ByVal RowID_ As Long _
                                                , ByVal FA_AssetOperation_ID_ As Long _
                                                ) As Boolean
        ' Writes the FA_AssetOperation_ID link on an existing row. Insert_ never sets that column,
        ' so within this class only this method sets the link that CanDelete later reads. No audit
        ' columns or RowUpdateVersion are touched.
        Dim ReturnValue As Boolean = False
        Dim Cm As New SqlClient.SqlCommand
        Try
            Dim ColumnsName() As String = {FA_DepreciationDocD.FA_AssetOperation_ID.ToString _
                                         }
            Dim ColumnsValue() As Object = {FA_AssetOperation_ID_ _
                                          }

            ' Same builder call and @RowID condition as Update_, but with a single column/value
            ' pair.
            Cm = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Update_Command(FA_DepreciationDocD.TableName_ _
                                                                    , ColumnsName _
                                                                    , ColumnsValue _
                                                                    , "(RowID = @RowID)" _
                                                                    )

            Cm.Connection = Connection_
            Cm.Transaction = Transaction_

            '===============================================================
            Cm.Parameters.AddWithValue("@RowID", RowID_)
            '===============================================================
            Cm.ExecuteNonQuery()
            ' As in Update_, a RowID with no matching row still yields True.
            ReturnValue = True

        Catch ex As SqlClient.SqlException
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Update_FA_AssetOperation_ID"
            End With
        Catch ex As Exception
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Update_FA_AssetOperation_ID"
            End With
        Finally
            Cm.Dispose()
        End Try

        Return ReturnValue
    End Function
    '-------------------------------------------------------------------
    Public Function Delete_(ByVal RowID_ As Long _
                           ) As Boolean
        ' Deletes one row by RowID on Connection_ and Transaction_. It does not call CanDelete
        ' itself, so callers that need the last-operation rule must call CanDelete first.
        Dim ReturnValue As Boolean = False
        Dim Cm As New SqlClient.SqlCommand
        Try
            ' Here the RowID condition is passed as a column/value pair, unlike the updates, which
            ' pass literal WHERE text with @RowID.
            Dim ColumnsName() As String = {FA_DepreciationDocD.RowID.ToString _
                                          }
            Dim ColumnsValue() As Object = {RowID_ _
                                           }

            Cm = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Delete_Command(FA_DepreciationDocD.TableName_ _
                                                                     , ColumnsName _
                                                                     , ColumnsValue _
                                                                     )

            Cm.Connection = Connection_
            Cm.Transaction = Transaction_

            Cm.ExecuteNonQuery()
            ' Deleting a RowID that does not exist also returns True, since no exception is
            ' raised.
            ReturnValue = True

        Catch ex As SqlClient.SqlException
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Delete_"
            End With
        Catch ex As Exception
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Delete_"
            End With
        Finally
            Cm.Dispose()
        End Try

        Return ReturnValue
    End Function
    '-------------------------------------------------------------------
    Public Function Select_By_RowID(ByVal RowID_ As Long _
                                   ) As DataTable
        ' Reads one row by RowID into a DataTable on its own short-lived connection, outside
        ' Transaction_. Unlike the write methods, it records the error and then rethrows. Callers
        ' such as CanEdit and CanDelete therefore get an exception rather than an empty table.
        Dim Ds As New DataSet
        Dim Da As New SqlClient.SqlDataAdapter
        Dim Cn As New SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim Cm As New SqlClient.SqlCommand
        Try
            Cn.Open()

            ' This query sets no isolation level, so it runs under the connection's default,
            ' unlike the READ UNCOMMITTED queries below.
            Cm = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_SelectAll_Command(FA_DepreciationDocD.TableName_ _
                                                                        , "RowID = @RowID" _
                                                                        )
            Cm.Connection = Cn
            '===============================================================
            Cm.Parameters.AddWithValue("@RowID", RowID_)
            '===============================================================
            Da.SelectCommand = Cm
            ' Fill creates one table for the single result set. Tables(0) is empty when RowID does
            ' not exist, and CanEdit and CanDelete test exactly that.
            Da.Fill(Ds)

        Catch ex As SqlClient.SqlException
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
            Throw
        Catch ex As Exception
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
            Throw
        Finally
            Cm.Dispose()
            Da.Dispose()

            ' Checking the state first means Close is only attempted when Open succeeded.
            If (Cn.State = ConnectionState.Open) Then
                Cn.Close()
            End If
        End Try

        ' The Return sits after the Try block because every Catch rethrows, so Ds.Tables(0) is
        ' only reached after a successful Fill.
        Return Ds.Tables(0)
    End Function
    '-------------------------------------------------------------------
    Public Function Select_All(ByVal IsActive_ As ERP_Common.Enums.IsActive _
                               , ByVal FA_DepreciationDocH_ID_ As Long _
                               , ByVal Where_ As String _
                               ) As DataTable
        ' Lists the detail rows of one header document for the current company, with asset and
        ' user display columns. The IsActive_ choice and the free-form Where_ text narrow the
        ' list. Errors are recorded in Err_ and rethrown.
        Dim Ds As New DataSet
        Dim Da As New SqlClient.SqlDataAdapter
        Dim Cn As New SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim Cm As New SqlClient.SqlCommand
        Try
            Dim _Where_IsActive As String = ""
            ' An IsActive_ value outside these three cases leaves the filter empty, the same as
            ' ActivesAndDeactives.
            Select Case IsActive_
                Case ERP_Common.Enums.IsActive.ActivesAndDeactives
                    _Where_IsActive = ""

                Case ERP_Common.Enums.IsActive.Actives
                    _Where_IsActive = "and (A.IsActive=1)"

                Case ERP_Common.Enums.IsActive.Deactives
                    _Where_IsActive = "and (A.IsActive=0)"
            End Select
            '--------------------------------------------------------------
            Dim CMD_SubQuery As String = ""
            ' The LEFT JOINs add the asset code and name and the inserting and updating user
            ' names. Detail rows whose asset or user row is missing still appear, with NULL in
            ' those columns.
            CMD_SubQuery &= "SELECT A.*" & vbCrLf
            CMD_SubQuery &= ",FA.RowCode AS FA_Asset_ID_C" & vbCrLf
            CMD_SubQuery &= ",FA.RowName AS FA_Asset_ID_N" & vbCrLf
            CMD_SubQuery &= ",U1.RowName AS InsertedBy_N" & vbCrLf
            CMD_SubQuery &= ",U2.RowName AS UpdatedBy_N" & vbCrLf
            CMD_SubQuery &= "FROM FA_DepreciationDocD A " & vbCrLf
            CMD_SubQuery &= "LEFT JOIN FA_Asset FA ON A.FA_Asset_ID = FA.RowID" & vbCrLf
            CMD_SubQuery &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
            CMD_SubQuery &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
            CMD_SubQuery &= "WHERE (1=1)" & vbCrLf
            ' The company comes from the session, not from a parameter, so a matching header ID
            ' never brings back rows of another company.
            CMD_SubQuery &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            CMD_SubQuery &= "AND (A.FA_DepreciationDocH_ID = @FA_DepreciationDocH_ID)" & vbCrLf
            CMD_SubQuery &= _Where_IsActive & vbCrLf

            Dim CMD_Extra As String = ""
            ' READ UNCOMMITTED lets the query read rows that other transactions have not yet
            ' committed, without waiting on their locks. This SET statement returns no result set,
            ' so the SELECT is still Tables(0).
            CMD_Extra &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            CMD_Extra &= "SELECT * FROM " & vbCrLf
            ' Wrapping the joined query as Q lets Where_ use the computed aliases, such as
            ' FA_Asset_ID_C or InsertedBy_N, without table prefixes.
            CMD_Extra &= "(" & CMD_SubQuery & ")Q" & vbCrLf
            CMD_Extra &= "WHERE (1=1) " & vbCrLf
            ' Where_ is pasted verbatim after WHERE (1=1), so it must be empty or begin with AND,
            ' e.g. "AND (DepreciationPrice > 0)". It cannot use the A., FA., U1. or U2. prefixes,
            ' which exist only inside Q.
            CMD_Extra &= Where_ & vbCrLf
            CMD_Extra &= "" & vbCrLf

            Cn.Open()
            Cm.Connection = Cn
            Cm.CommandType = CommandType.Text
            Cm.CommandText = CMD_Extra
            With Cm
                '-----------------Add all  parameters-----------------------
                .Parameters.AddWithValue("@GN_Company_ID", ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@FA_DepreciationDocH_ID", FA_DepreciationDocH_ID_)
                '-----------------------------------------------------------------------------------
            End With

            Da.SelectCommand = Cm
            Da.Fill(Ds)

        Catch ex As SqlClient.SqlException
            ERP_Common.PublicVariables.Err_.ErrDesc = ex.Message
            ERP_Common.PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            ERP_Common.PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_All"
            ' After recording the error, the exception is rethrown to the caller, as in
            ' Select_By_RowID.
            Throw
        Catch ex As Exception
            ERP_Common.PublicVariables.Err_.ErrDesc = Err.Description
            ERP_Common.PublicVariables.Err_.ErrNumber = Err.Number
            ERP_Common.PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_All"
            Throw
        Finally
            Cm.Dispose()
            Da.Dispose()

            If (Cn.State = ConnectionState.Open) Then
                Cn.Close()
            End If
        End Try

        ' With no matching rows this is an empty table that still has Q's columns.
        Return Ds.Tables(0)
    End Function
    '-------------------------------------------------------------------
    Public Function Get_MAX_FDate(ByVal FA_Asset_ID_ As Long _
                                  ) As String
        ' Returns, as text, the latest header FDate among all depreciation documents that contain
        ' the given asset. The empty string is the starting value. It is also returned when the
        ' query raises an error, which is recorded in Err_ but not rethrown.
        Dim ReturnValue As String = ""

        Dim Cn As New SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim Cm As New SqlClient.SqlCommand
        Try
            '-------------------------------------------------------------------
            Dim CMD As String = ""
            CMD &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            CMD &= "SELECT MAX(H.FDate) " & vbCrLf
            CMD &= "FROM FA_DepreciationDocD A" & vbCrLf
            ' The LEFT JOIN keeps detail rows whose header is missing, but MAX skips their NULL
            ' FDate. An asset with no detail rows at all gives a single NULL.
            CMD &= "LEFT JOIN FA_DepreciationDocH H ON A.FA_DepreciationDocH_ID = H.RowID" & vbCrLf
            CMD &= "WHERE (A.FA_Asset_ID = @FA_Asset_ID)" & vbCrLf
            CMD &= "" & vbCrLf
            '-------------------------------------------------------------------

            Cn.Open()
            Cm.Connection = Cn
            ' CommandTimeout is in seconds, so this query may run far longer than the default 30
            ' seconds before it fails.
            Cm.CommandTimeout = 2000
            Cm.CommandType = CommandType.Text
            Cm.CommandText = CMD
            With Cm
                '-----------------Add all  parameters-----------------------
                .Parameters.AddWithValue("@FA_Asset_ID", FA_Asset_ID_)
                '-----------------------------------------------------------------------------------
            End With

            ' ExecuteScalar returns the single MAX value, which is DBNull when nothing matched.
            ' GetStringValue is given the empty string as its fallback.
            ReturnValue = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(Cm.ExecuteScalar, "")

        Catch ex As SqlClient.SqlException
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_MAX_FDate"
            End With
        Catch ex As Exception
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Get_MAX_FDate"
            End With
        Finally
            Cm = Nothing

            If (Cn.State = ConnectionState.Open) Then
                Cn.Close()
            End If
        End Try

        ' Callers cannot tell a query error from an asset with no dates, since both cases can end
        ' in the empty string.
        Return ReturnValue
    End Function
    '-------------------------------------------------------------------
    Public Function Get_FA_AssetOperation_ID(ByVal RowID_ As Long _
                                  ) As Long
        ' Reads the FA_AssetOperation_ID stored on one detail row. The starting value, -1, is
        ' returned when the query raises an error, and -1 is also the fallback passed to
        ' GetNumericValue for the scalar result.
        Dim ReturnValue As Long = -1

        Dim Cn As New SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim Cm As New SqlClient.SqlCommand
        Try
            '-------------------------------------------------------------------
            Dim CMD As String = ""
            CMD &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            CMD &= "SELECT A.FA_AssetOperation_ID " & vbCrLf
            CMD &= "FROM FA_DepreciationDocD A" & vbCrLf
            CMD &= "WHERE (A.RowID = @RowID)" & vbCrLf
            CMD &= "" & vbCrLf
            '-------------------------------------------------------------------

            Cn.Open()
            Cm.Connection = Cn
            Cm.CommandTimeout = 2000
            Cm.CommandType = CommandType.Text
            Cm.CommandText = CMD
            With Cm
                '-----------------Add all  parameters-----------------------
                .Parameters.AddWithValue("@RowID", RowID_)
                '-----------------------------------------------------------------------------------
            End With

            ' ExecuteScalar returns Nothing when RowID has no row, and DBNull when the link column
            ' is NULL. Both pass through GetNumericValue with -1 as the fallback before
            ' Convert.ToInt64.
            ReturnValue = Convert.ToInt64(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(Cm.ExecuteScalar, -1))

        Catch ex As SqlClient.SqlException
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_FA_AssetOperation_ID"
            End With
        Catch ex As Exception
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Get_FA_AssetOperation_ID"
            End With
        Finally
            ' The command is released by dropping the reference; the connection is closed below
            ' whenever Open succeeded.
            Cm = Nothing

            If (Cn.State = ConnectionState.Open) Then
                Cn.Close()
            End If
        End Try

        Return ReturnValue
    End Function
    '-------------------------------------------------------------------
    Public Function CanEdit(ByVal RowID_ As Long _
                            , ByVal IsShowErrMsg_ As Boolean _
                            ) As Boolean
        ' Checks for editing only that the row still exists. Err_ is cleared first so a message
        ' from an earlier call is not shown. Because Select_By_RowID rethrows, a database error
        ' escapes this method instead of producing False.
        Dim ReturnValue As Boolean = False

        ERP_Common.PublicVariables.Err_.ClearErr()

        ' Zero rows sets a not-found description in Err_; any row at all is enough to allow
        ' editing.
        If (Select_By_RowID(RowID_).Rows.Count = 0) Then
            ERP_Common.PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
        Else
            '-------------------------------------------------------------------
            ReturnValue = True
        End If

        ' Showing the message is optional, so callers can test silently and still read
        ' Err_.ErrDesc afterwards.
        If (ReturnValue = False And IsShowErrMsg_ = True) Then
            ERP_Common.PublicVariables.Err_.MsgErr()
        End If

        Return ReturnValue
    End Function
    '----------------------------------------------------------------------
    Public Function CanDelete(ByVal RowID_ As Long _
                            , ByVal IsShowErrMsg_ As Boolean _
                            ) As Boolean
        ' Allows deletion only when the row exists and its asset operation is the one
        ' Get_FA_AssetOperation_ID_Last reports for the same asset. As in CanEdit, Err_ is cleared
        ' first and a failure of Select_By_RowID propagates.
        Dim ReturnValue As Boolean = False

        ERP_Common.PublicVariables.Err_.ClearErr()

        If (Select_By_RowID(RowID_).Rows.Count = 0) Then
            ERP_Common.PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
        Else
            ' These helpers are built with their parameterless constructors, so none of this
            ' instance's Connection_ or Transaction_ is passed to them.
            Dim FA_AssetOperation_DB As New FA_AssetOperation
            Dim FA_Asset_DB As New FA_Asset

            ' The asset is found through the operation link, not through this row's FA_Asset_ID
            ' column. If the link is NULL, what is passed on is whatever GetNumericValue yields
            ' with its -1 fallback.
            Dim CurrentFA_AssetOperation_ID As Long = Get_FA_AssetOperation_ID(RowID_)
            Dim CurrentFA_Asset_ID As Long = FA_AssetOperation_DB.Get_FA_Asset_ID(CurrentFA_AssetOperation_ID)

            ' Example: if this row's operation is 14 and the asset's last operation is 17, the IDs
            ' differ and deletion is refused. Only when both are 17 does ReturnValue become True.
            If (CurrentFA_AssetOperation_ID <> FA_Asset_DB.Get_FA_AssetOperation_ID_Last(CurrentFA_Asset_ID)) Then
                ERP_Common.PublicVariables.Err_.ErrDesc = "امکان حذف وجود ندارد" & ControlChars.NewLine _
                                                        & ControlChars.NewLine _
                                                        & "عملیات دارایی باید آخرین عملیات باشد، تا امکان حذف وجود داشته باشد"

            Else
                ReturnValue = True
            End If
        End If

        ' As in CanEdit, the message is shown only on request, and Err_.ErrDesc keeps the reason
        ' either way.
        If (ReturnValue = False And IsShowErrMsg_ = True) Then
            ERP_Common.PublicVariables.Err_.MsgErr()
        End If

        Return ReturnValue
    End Function

End Class
'------------------------------------------------------------------------------
End Namespace
