#Region "Option"
Option Strict On
Option Explicit On
Option Infer Off
#End Region

#Region "Imports"
Imports System.Data.SqlClient
Imports WelmeviaLibrary
Imports WelmeviaLibrary.WelmeviaValidation
Imports ERP_Common
#End Region

Namespace CommodityManagement

    ''' <summary>
    ''' Reads and writes unit-of-measure conversion rows in CM_MeasureConvert, each holding a From
    ''' unit, a To unit and a ConvertValue for the current company. Insert_, Update_ and Delete_ run
    ''' on the Connection and Transaction the caller supplies through the constructor or properties,
    ''' so commit and rollback belong to the caller. The read and check methods open their own
    ''' connection from PublicVariables.CnString and close it in Finally. All methods record
    ''' failures in the shared PublicVariables.Err_ object; writes and checks then return False or
    ''' -1, while the two Select methods also rethrow. CanDelete reads a row by RowID, then asks
    ''' CM_Good whether its unit pair is in use in either direction.
    ''' </summary>
    Public Class CM_MeasureConvert

#Region "Constants & Data Members"
        ''' <summary>
        ''' Prefix for ErrRutine, so each recorded error names this class and the failing method,
        ''' e.g. the text ending in "Insert_".
        ''' </summary>
        Private Const ClassFullName_ As String = "ERP_DatabaseLayer.CommodityManagement.CM_MeasureConvert."
        ''' <summary>
        ''' Column-name constants shared by the insert, update, delete and row-reading code, so a
        ''' renamed column needs changing in one place.
        ''' </summary>
        Public Const TableName_ As String = "CM_MeasureConvert"
        Public Const RowID As String = "RowID"
        Public Const GN_Company_ID As String = "GN_Company_ID"
        Public Const CM_MeasureUnit_ID_From As String = "CM_MeasureUnit_ID_From"
        Public Const CM_MeasureUnit_ID_To As String = "CM_MeasureUnit_ID_To"
        Public Const ConvertValue As String = "ConvertValue"
        Public Const RowDesc As String = "RowDesc"
        Public Const UniqueIdentifierValue As String = "UniqueIdentifierValue"

        ''' <summary>
        ''' The write methods use only these two members, so both must be set before Insert_,
        ''' Update_ or Delete_ is called; the read methods ignore them.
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
#End Region

#Region "Construction & Destruction"
        ''' <summary>
        ''' Use this overload for writes; the parameterless one leaves Transaction_ and Connection_
        ''' as Nothing until the properties are set.
        ''' </summary>
        Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
            Transaction_ = _Transaction
            Connection_ = _Connection
        End Sub
        Public Sub New()
        End Sub
#End Region

#Region "Methods"

        Public Function Insert_(ByVal CM_MeasureUnit_ID_From_ As Int64, _
                                ByVal CM_MeasureUnit_ID_To_ As Int64, _
                                ByVal ConvertValue_ As Decimal, _
                                ByVal RowDesc_ As String, _
                                ByVal UniqueIdentifierValue_ As String _
                                ) As Boolean

            ' Stays False unless ExecuteNonQuery completes; either Catch leaves it False, and the
            ' caller reads PublicVariables.Err_ for the reason.
            Dim res As Boolean = False
            ' Starts as a fresh command so the Dispose in Finally has an object even if the
            ' builder throws before replacing it.
            Dim Command As New System.Data.SqlClient.SqlCommand

            Try

                ' The company comes from the current session, not from a parameter, so rows are
                ' always stamped with the logged-in company. CInt narrows RowID to Integer; a
                ' value outside that range throws and ends in the general Catch, so Insert_
                ' returns False.
                Dim A_ As Integer = CInt(PublicVariables.CurrentCompanyInfo_.RowID)

                ' ColNames and ColValues are matched by position, so both arrays must keep the
                ' same order and length.
                Dim ColNames() As Object = {GN_Company_ID, CM_MeasureUnit_ID_From, CM_MeasureUnit_ID_To, ConvertValue, RowDesc, UniqueIdentifierValue}
                Dim ColValues() As Object = {A_, CM_MeasureUnit_ID_From_, CM_MeasureUnit_ID_To_, ConvertValue_, RowDesc_, UniqueIdentifierValue_}
                Command = WelmeviaSQL.SQL_Builder.Build_Insert_Command(TableName_, ColNames, ColValues)
                Command.Connection = Connection_
                ' Running under the caller's transaction means the new row is not committed here;
                ' a rollback by the caller removes it.
                Command.Transaction = Transaction_
                Command.CommandTimeout = 300
                Command.ExecuteNonQuery()
                res = True

            Catch exp As SqlException
                Dim ErrObj As ERP_Common.AppErrors = PublicVariables.Err_
                ErrObj.ErrDesc = exp.Message
                ErrObj.ErrNumber = Microsoft.VisualBasic.Err.Number.ToString & "/" & exp.ErrorCode.ToString
                ErrObj.ErrRutine = ClassFullName_ & "Insert_"

            Catch exp As Exception
                Dim ErrObj As ERP_Common.AppErrors = PublicVariables.Err_
                ErrObj.ErrDesc = Microsoft.VisualBasic.Err.Description
                ErrObj.ErrNumber = Microsoft.VisualBasic.Err.Number.ToString
                ErrObj.ErrRutine = ClassFullName_ & "Insert_"

            Finally
                Command.Dispose()
            End Try

            Return res

        End Function

        ''' <summary>
        ''' Only ConvertValue and RowDesc can change; to alter the From or To unit, a row must be
        ''' deleted and inserted again.
        ''' </summary>
        Public Function Update_(ByVal RowID_ As Int64, _
                                ByVal ConvertValue_ As Decimal, _
                                ByVal RowDesc_ As String _
                                ) As Boolean

            Dim res As Boolean = False
            Dim Command As New System.Data.SqlClient.SqlCommand

            Try

                Dim ColNames() As Object = {ConvertValue, RowDesc}
                Dim ColValues() As Object = {ConvertValue_, RowDesc_}
                ' The builder gets the WHERE clause as text, so the @RowID it references is
                ' supplied afterwards as a parameter.
                Command = WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, ColNames, ColValues, "(RowID = @RowID)")
                Command.Connection = Connection_
                Command.Transaction = Transaction_
                Command.CommandTimeout = 300
                Command.Parameters.AddWithValue("@RowID", RowID_)

                ' The statement's row count is not checked, so a RowID that matches no row still
                ' returns True.
                Command.ExecuteNonQuery()
                res = True

            Catch exp As SqlException
                Dim ErrObj As ERP_Common.AppErrors = PublicVariables.Err_
                ErrObj.ErrDesc = exp.Message
                ErrObj.ErrNumber = Microsoft.VisualBasic.Err.Number.ToString & "/" & exp.ErrorCode.ToString
                ErrObj.ErrRutine = ClassFullName_ & "Update_"

            Catch exp As Exception
                Dim ErrObj As ERP_Common.AppErrors = PublicVariables.Err_
                ErrObj.ErrDesc = Microsoft.VisualBasic.Err.Description
                ErrObj.ErrNumber = Microsoft.VisualBasic.Err.Number.ToString
                ErrObj.ErrRutine = ClassFullName_ & "Update_"

            Finally
                Command.Dispose()
            End Try

            Return res

        End Function

        ''' <summary>
        ''' Delete_ does not call CanDelete itself; the usage check must be run by the caller
        ''' beforehand if it is wanted.
        ''' </summary>
        Public Function Delete_(ByVal RowID_ As Int64) As Boolean
            Dim res As Boolean = False
            Dim Command As New SqlCommand

            Try

                Dim ColNames() As Object = {RowID}
                Dim ColValues() As Object = {RowID_}
                ' RowID is the only column passed, so the row is chosen by RowID alone.
                Command = WelmeviaSQL.SQL_Builder.Build_Delete_Command(TableName_, ColNames, ColValues)
                Command.Connection = Connection_
                Command.Transaction = Transaction_
                Command.CommandTimeout = 300
                Command.ExecuteNonQuery()
                res = True

            Catch exp As SqlException
                Dim ErrObj As ERP_Common.AppErrors = PublicVariables.Err_
                ErrObj.ErrDesc = exp.Message
                ErrObj.ErrNumber = Microsoft.VisualBasic.Err.Number.ToString & "/" & exp.ErrorCode.ToString
                ErrObj.ErrRutine = ClassFullName_ & "Delete_"

            Catch exp As Exception
                Dim ErrObj As ERP_Common.AppErrors = PublicVariables.Err_
                ErrObj.ErrDesc = Microsoft.VisualBasic.Err.Description
                ErrObj.ErrNumber = Microsoft.VisualBasic.Err.Number.ToString
                ErrObj.ErrRutine = ClassFullName_ & "Delete_"

            Finally
                Command.Dispose()
            End Try

            Return res
        End Function

        ''' <summary>
        ''' Reads on its own connection, outside any transaction set on this instance. An empty
        ''' result gives an empty table, not an error, and errors are rethrown after being recorded,
        ''' so nothing is returned on failure.
        ''' </summary>
        Public Function Select_By_RowID(ByVal RowID_ As Int64) As DataTable
            Dim dSet As New DataSet
            Dim da As New SqlDataAdapter
            Dim cn As New SqlConnection(PublicVariables.CnString)
            Dim cmd As New SqlCommand

            Try
                cn.Open()
                cmd = WelmeviaSQL.SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
                cmd.Connection = cn
                ' Reads get 2000 seconds, against 300 for the write commands.
                cmd.CommandTimeout = 2000
                cmd.Parameters.AddWithValue("@RowID", RowID_)
                da.SelectCommand = cmd
                da.Fill(dSet)

            Catch exp As SqlException
                Dim ErrObj As ERP_Common.AppErrors = PublicVariables.Err_
                ErrObj.ErrDesc = exp.Message
                ErrObj.ErrNumber = Microsoft.VisualBasic.Err.Number.ToString & "/" & exp.ErrorCode.ToString
                ErrObj.ErrRutine = ClassFullName_ & "Select_By_RowID"
                Throw

            Catch exp As Exception
                Dim ErrObj As ERP_Common.AppErrors = PublicVariables.Err_
                ErrObj.ErrDesc = Microsoft.VisualBasic.Err.Description
                ErrObj.ErrNumber = Microsoft.VisualBasic.Err.Number.ToString
                ErrObj.ErrRutine = ClassFullName_ & "Select_By_RowID"
                Throw

            Finally
                cmd.Dispose()
                da.Dispose()
                If cn.State = ConnectionState.Open Then
                    cn.Close()
                End If

            End Try

            ' A successful Fill leaves at least one table in the DataSet, so Tables(0) is the
            ' result set even when it has no rows.
            Return dSet.Tables(0)
        End Function

        ''' <summary>
        ''' Passing -1 for CM_MeasureGroup_ID_ turns the group filter off. Where_ is appended after
        ''' "WHERE (1=1)", so it must be empty or start with AND, e.g. "AND (ConvertValue &gt; 1)".
        ''' It may use the _N name columns, because it filters the wrapped query Q. An empty or
        ''' blank SortFileds_ leaves the rows unordered.
        ''' </summary>
        Public Function Select_All(ByVal CM_MeasureGroup_ID_ As Int64, _
                                   ByVal Where_ As String, _
                                   ByVal SortFileds_ As String) As DataTable

            Dim dSet As New DataSet
            Dim da As New SqlDataAdapter
            Dim cn As New SqlConnection(PublicVariables.CnString)
            Dim cmd As New SqlCommand

            Try

                Dim sqlText As String = ""
                sqlText &= "SELECT A.*" & vbCrLf
                sqlText &= ",MG.RowName AS CM_MeasureGroup_ID_N" & vbCrLf
                sqlText &= ",MU1.RowName AS CM_MeasureUnit_ID_From_N" & vbCrLf
                sqlText &= ",MU2.RowName AS CM_MeasureUnit_ID_To_N" & vbCrLf
                sqlText &= "FROM CM_MeasureConvert A " & vbCrLf
                ' LEFT JOINs keep a conversion row even if a unit or group row is missing; its _N
                ' name columns then come back as NULL.
                sqlText &= "LEFT JOIN CM_MeasureUnit MU1 ON A.CM_MeasureUnit_ID_From = MU1.RowID" & vbCrLf
                sqlText &= "LEFT JOIN CM_MeasureUnit MU2 ON A.CM_MeasureUnit_ID_To = MU2.RowID" & vbCrLf
                ' The group is taken from the From unit (MU1), so the group filter and
                ' CM_MeasureGroup_ID_N describe the From side only.
                sqlText &= "LEFT JOIN CM_MeasureGroup MG ON MU1.CM_MeasureGroup_ID = MG.RowID" & vbCrLf
                sqlText &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                If CM_MeasureGroup_ID_ <> -1 Then
                    sqlText &= "AND (MU1.CM_MeasureGroup_ID = @CM_MeasureGroup_ID)" & vbCrLf
                End If
                sqlText &= vbCrLf

                Dim All_Query As String = ""

                ' READ UNCOMMITTED lets the list read rows that other transactions have not yet
                ' committed.
                All_Query &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                All_Query &= "SELECT * FROM " & vbCrLf
                ' Wrapping the join in a derived table lets Where_ and SortFileds_ use the alias
                ' names, such as CM_MeasureUnit_ID_From_N, as plain columns.
                All_Query &= "(" & sqlText & ")Q" & vbCrLf
                All_Query &= "WHERE (1=1) " & vbCrLf
                All_Query &= Where_ & vbCrLf
                ' SortFileds_ is trimmed before its length is tested; if it is Nothing, Trim
                ' throws, and the general Catch records and rethrows.
                If SortFileds_.Trim.Length > 0 Then
                    All_Query &= "ORDER BY " & SortFileds_ & vbCrLf
                End If
                All_Query &= vbCrLf

                cn.Open()
                cmd.Connection = cn
                cmd.CommandTimeout = 2000
                cmd.CommandType = CommandType.Text
                cmd.CommandText = All_Query

                With cmd
                    .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    ' This parameter is added in both cases, but the text refers to it only when
                    ' the group filter was added above.
                    .Parameters.AddWithValue("@CM_MeasureGroup_ID", CM_MeasureGroup_ID_)
                End With

                da.SelectCommand = cmd
                da.Fill(dSet)

            Catch exp As SqlException
                Dim ErrObj As ERP_Common.AppErrors = PublicVariables.Err_
                ErrObj.ErrDesc = exp.Message
                ErrObj.ErrNumber = Microsoft.VisualBasic.Err.Number.ToString & "/" & exp.ErrorCode.ToString
                ErrObj.ErrRutine = ClassFullName_ & "Select_All"
                Throw

            Catch exp As Exception
                Dim ErrObj As ERP_Common.AppErrors = PublicVariables.Err_
                ErrObj.ErrDesc = Microsoft.VisualBasic.Err.Description
                ErrObj.ErrNumber = Microsoft.VisualBasic.Err.Number.ToString
                ErrObj.ErrRutine = ClassFullName_ & "Select_All"
                Throw

            Finally
                cmd.Dispose()
                da.Dispose()
                If cn.State = ConnectionState.Open Then
                    cn.Close()
                End If

            End Try

            Return dSet.Tables(0)
        End Function

#Region "IsUnique"
        ''' <summary>
        ''' Returns True when no other row of the current company has the same From/To pair. The row
        ''' whose RowID equals RowID_ is left out, so editing row 12 without changing its pair
        ''' counts 0 and returns True. For a new row, pass a RowID that matches no row. The pair is
        ''' directional, so (From 5, To 7) does not clash with (From 7, To 5).
        ''' </summary>
        Public Function IsUnique_MeasureUnit_ID(ByVal CM_MeasureUnit_ID_From_ As Int64, _
                                                ByVal CM_MeasureUnit_ID_To_ As Int64, _
                                                ByVal RowID_ As Int64) As Boolean
            ' Starts False, so a failed query reports "not unique" instead of allowing a duplicate
            ' through.
            Dim Result As Boolean = False
            Dim cn As New SqlConnection(PublicVariables.CnString)
            Dim cmd As New SqlCommand

            Try

                Dim sqlText As String = ""

                sqlText &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                sqlText &= "SELECT COUNT(*) " & vbCrLf
                sqlText &= "FROM CM_MeasureConvert A" & vbCrLf
                sqlText &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                sqlText &= "AND (A.CM_MeasureUnit_ID_From = @CM_MeasureUnit_ID_From)" & vbCrLf
                sqlText &= "AND (A.CM_MeasureUnit_ID_To = @CM_MeasureUnit_ID_To)" & vbCrLf
                sqlText &= "AND (A.RowID <> @RowID)" & vbCrLf
                sqlText &= vbCrLf

                cn.Open()
                cmd.Connection = cn
                cmd.CommandTimeout = 2000
                cmd.CommandType = CommandType.Text
                cmd.CommandText = sqlText

                With cmd
                    .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@CM_MeasureUnit_ID_From", CM_MeasureUnit_ID_From_)
                    .Parameters.AddWithValue("@CM_MeasureUnit_ID_To", CM_MeasureUnit_ID_To_)
                    .Parameters.AddWithValue("@RowID", RowID_)
                End With

                ' COUNT(*) always returns one row; any count of one or more means the pair is
                ' taken.
                If CLng(Validating.GetNumericValue(cmd.ExecuteScalar, 0)) = 0 Then
                    Result = True
                Else
                    Result = False
                End If

            Catch exp As SqlException
                Dim ErrObj As ERP_Common.AppErrors = PublicVariables.Err_
                ErrObj.ErrDesc = exp.Message
                ErrObj.ErrNumber = Microsoft.VisualBasic.Err.Number.ToString & "/" & exp.ErrorCode.ToString
                ErrObj.ErrRutine = ClassFullName_ & "IsUnique_MeasureUnit_ID"

            Catch exp As Exception
                Dim ErrObj As ERP_Common.AppErrors = PublicVariables.Err_
                ErrObj.ErrDesc = Microsoft.VisualBasic.Err.Description
                ErrObj.ErrNumber = Microsoft.VisualBasic.Err.Number.ToString
                ErrObj.ErrRutine = ClassFullName_ & "IsUnique_MeasureUnit_ID"

            Finally
                ' The command is only released here, not disposed; closing cn ends the work on the
                ' server.
                cmd = Nothing
                If cn.State = ConnectionState.Open Then
                    cn.Close()
                End If
            End Try

            Return Result
        End Function
#End Region

#Region "IsExist"
        ''' <summary>
        ''' Same directional pair lookup as IsUnique_MeasureUnit_ID without the RowID exclusion,
        ''' with the result inverted: True when any row for the current company has the pair. An
        ''' error leaves the result False, the same as "not found".
        ''' </summary>
        Public Function IsExist_(ByVal CM_MeasureUnit_ID_From_ As Int64, _
                                 ByVal CM_MeasureUnit_ID_To_ As Int64) As Boolean
            Dim Result As Boolean = False
            Dim cn As New SqlConnection(PublicVariables.CnString)
            Dim cmd As New SqlCommand

            Try

                Dim sqlText As String = ""

                sqlText &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                sqlText &= "SELECT COUNT(*) " & vbCrLf
                sqlText &= "FROM CM_MeasureConvert A" & vbCrLf
                sqlText &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                sqlText &= "AND (A.CM_MeasureUnit_ID_From = @CM_MeasureUnit_ID_From)" & vbCrLf
                sqlText &= "AND (A.CM_MeasureUnit_ID_To = @CM_MeasureUnit_ID_To)" & vbCrLf
                sqlText &= vbCrLf

                cn.Open()
                cmd.Connection = cn
                cmd.CommandTimeout = 2000
                cmd.CommandType = CommandType.Text
                cmd.CommandText = sqlText

                With cmd
                    .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@CM_MeasureUnit_ID_From", CM_MeasureUnit_ID_From_)
                    .Parameters.AddWithValue("@CM_MeasureUnit_ID_To", CM_MeasureUnit_ID_To_)
                End With

                If CLng(Validating.GetNumericValue(cmd.ExecuteScalar, 0)) > 0 Then
                    Result = True
                Else
                    Result = False
                End If

            Catch exp As SqlException
                Dim ErrObj As ERP_Common.AppErrors = PublicVariables.Err_
                ErrObj.ErrDesc = exp.Message
                ErrObj.ErrNumber = Microsoft.VisualBasic.Err.Number.ToString & "/" & exp.ErrorCode.ToString
                ErrObj.ErrRutine = ClassFullName_ & "IsExist_"

            Catch exp As Exception
                Dim ErrObj As ERP_Common.AppErrors = PublicVariables.Err_
                ErrObj.ErrDesc = Microsoft.VisualBasic.Err.Description
                ErrObj.ErrNumber = Microsoft.VisualBasic.Err.Number.ToString
                ErrObj.ErrRutine = ClassFullName_ & "IsExist_"

            Finally
                cmd = Nothing
                If cn.State = ConnectionState.Open Then
                    cn.Close()
                End If
            End Try

            Return Result
        End Function
#End Region

#Region "CanDelete"
        ''' <summary>
        ''' ClearErr runs first so that a message left by an earlier call is not shown for this
        ''' check. Select_By_RowID rethrows its errors, so a failed read escapes from CanDelete
        ''' instead of returning False.
        ''' </summary>
        Public Function CanDelete(ByVal RowID_ As Int64, _
                                   ByVal IsShowMsg_ As Boolean) As Boolean
            Dim canContinue As Boolean = False
            PublicVariables.Err_.ClearErr()

            ' If the RowID has no row, both IDs stay -1 and the CM_Good lookups run with -1, -1.
            Dim CM_MeasureUnit_ID_From_ As Int64 = -1, CM_MeasureUnit_ID_To_ As Int64 = -1

            Dim dt As DataTable = Select_By_RowID(RowID_)
            If dt.Rows.Count > 0 Then
                CM_MeasureUnit_ID_From_ = CLng(Validating.GetNumericValue(dt.Rows(0)(CM_MeasureUnit_ID_From), -1))
                CM_MeasureUnit_ID_To_ = CLng(Validating.GetNumericValue(dt.Rows(0)(CM_MeasureUnit_ID_To), -1))
            End If

            Dim objGood As New CommodityManagement.CM_Good
            ' The pair is tested in both orders, From to To and To to From, so a row cannot be
            ' deleted while goods use the relation in either direction. Both branches set the same
            ' message.
            If objGood.IsExist_MeasureConvert(CM_MeasureUnit_ID_From_, _
                                              CM_MeasureUnit_ID_To_) = True Then
                PublicVariables.Err_.ErrDesc = "این رابطه در تعاریف کالاها استفاده شده است، امکان حذف رابطه وجود ندارد"

            ElseIf objGood.IsExist_MeasureConvert(CM_MeasureUnit_ID_To_, _
                                                  CM_MeasureUnit_ID_From_) = True Then
                PublicVariables.Err_.ErrDesc = "این رابطه در تعاریف کالاها استفاده شده است، امکان حذف رابطه وجود ندارد"

            Else
                canContinue = True

            End If

            ' The message is shown only when the check fails and IsShowMsg_ is True; otherwise the
            ' caller can still read Err_.ErrDesc.
            If canContinue = False Then
                If IsShowMsg_ = True Then
                    PublicVariables.Err_.MsgErr()
                End If
            End If

            Return canContinue

        End Function
#End Region

#Region "Get Value"
        ''' <summary>
        ''' Looks up the factor stored for this exact direction only: with a row From = 5, To = 7,
        ''' ConvertValue = 1000, the call (5, 7) returns 1000, but (7, 5) finds no row unless a
        ''' separate reverse row exists. No row, or a failed query, yields -1.
        ''' </summary>
        Public Function Get_ConvertValue(ByVal CM_MeasureUnit_ID_From_ As Int64, _
                                              ByVal CM_MeasureUnit_ID_To_ As Int64) As Decimal
            Dim Result As Decimal = -1
            Dim cn As New SqlConnection(PublicVariables.CnString)
            Dim cmd As New SqlCommand

            Try

                Dim sqlText As String = ""

                sqlText &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                sqlText &= "SELECT A.ConvertValue" & vbCrLf
                sqlText &= "FROM CM_MeasureConvert A" & vbCrLf
                sqlText &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                sqlText &= "AND (A.CM_MeasureUnit_ID_From = @CM_MeasureUnit_ID_From)" & vbCrLf
                sqlText &= "AND (A.CM_MeasureUnit_ID_To = @CM_MeasureUnit_ID_To)" & vbCrLf
                sqlText &= vbCrLf

                cn.Open()
                cmd.Connection = cn
                cmd.CommandTimeout = 2000
                cmd.CommandType = CommandType.Text
                cmd.CommandText = sqlText

                With cmd
                    .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@CM_MeasureUnit_ID_From", CM_MeasureUnit_ID_From_)
                    .Parameters.AddWithValue("@CM_MeasureUnit_ID_To", CM_MeasureUnit_ID_To_)
                End With

                ' ExecuteScalar takes the first row's ConvertValue. IsUnique_MeasureUnit_ID is
                ' what keeps a pair from having more than one row.
                Result = Validating.GetNumericValue(cmd.ExecuteScalar, -1)

            Catch exp As SqlException
                Dim ErrObj As ERP_Common.AppErrors = PublicVariables.Err_
                ErrObj.ErrDesc = exp.Message
                ErrObj.ErrNumber = Microsoft.VisualBasic.Err.Number.ToString & "/" & exp.ErrorCode.ToString
                ErrObj.ErrRutine = ClassFullName_ & "Get_ConvertValue"

            Catch exp As Exception
                Dim ErrObj As ERP_Common.AppErrors = PublicVariables.Err_
                ErrObj.ErrDesc = Microsoft.VisualBasic.Err.Description
                ErrObj.ErrNumber = Microsoft.VisualBasic.Err.Number.ToString
                ErrObj.ErrRutine = ClassFullName_ & "Get_ConvertValue"

            Finally
                cmd = Nothing
                If cn.State = ConnectionState.Open Then
                    cn.Close()
                End If
            End Try

            Return Result
        End Function
#End Region

#End Region

    End Class

End Namespace
