Imports ERP_Common.Enums
Imports ERP_Common.PublicVariables
Imports ERP_Common.Executed
Imports WelmeviaLibrary
Imports WelmeviaLibrary.WelmeviaSQL
Imports System.Data.SqlClient
Imports WelmeviaLibrary.WelmeviaSQL.SQL_Builder
Imports WelmeviaLibrary.Common.ConvertFarsiNumToEng
Imports ERP_Common

Namespace General
''' <summary>
''' Data access for the GN_PersonNote table. Insert_, Update_ and Delete_ run on the caller's
''' Connection_ and Transaction_. The two Select methods open and close their own connection from
''' CnString. Every method records failures in the shared ERP_Common.PublicVariables.Err_ holder,
''' but the writes swallow the exception and return False, while the selects rethrow it.
''' </summary>
Public Class GN_PersonNote
#Region "TableName"
    ''' <summary>
    ''' Prefix for ErrRutine, so a recorded error names this class plus the failing method, e.g.
    ''' "ERP_DatabaseLayer.General.GN_PersonNote.Insert_".
    ''' </summary>
    Const ClassFullName_ As String = "ERP_DatabaseLayer.General.GN_PersonNote."
    Public Const TableName_ As String = "GN_PersonNote"
#End Region

    ''' <summary>
    ''' Insert_, Update_ and Delete_ attach this transaction to their commands, so it must belong to
    ''' Connection; SqlCommand rejects a transaction that was started on another connection.
    ''' </summary>
    Public Property Transaction() As SqlClient.SqlTransaction
        Get
            Return Transaction_
        End Get
        Set(ByVal value As SqlClient.SqlTransaction)
            Transaction_ = value
        End Set
    End Property
    ''' <summary>
    ''' Must already be open before a write method is called, because none of the methods here open
    ''' or close it.
    ''' </summary>
    Public Property Connection() As SqlClient.SqlConnection
        Get
            Return Connection_
        End Get
        Set(ByVal value As SqlClient.SqlConnection)
            Connection_ = value
        End Set
    End Property
    Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
        Me.Transaction_ = _Transaction
        Me.Connection_ = _Connection
    End Sub
    ''' <summary>
    ''' Leaves Connection and Transaction as Nothing. The Select methods still work, but the writes
    ''' then throw inside their Try, record the error in Err_ and return False.
    ''' </summary>
    Sub New()
    End Sub
    Private Transaction_ As SqlClient.SqlTransaction
    Private Connection_ As SqlClient.SqlConnection

#Region "SQL_Fields"
    ''' <summary>
    ''' Column-name constants; the write methods pair them by position with values in their Cols and
    ''' Vals arrays.
    ''' </summary>
    Public Const RowID As String = "RowID"
    Public Const GN_Company_ID As String = "GN_Company_ID"
    Public Const GN_Person_ID As String = "GN_Person_ID"
    Public Const Note As String = "Note"
    Public Const FDateReminder As String = "FDateReminder"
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
    ''' <summary>
    ''' Adds one note for the current company and user, taking InsertedBy, FDateInsert and
    ''' FTimeInsert from session state rather than from arguments. Returns True once ExecuteNonQuery
    ''' completes without an exception, whatever the affected-row count.
    ''' </summary>
    Public Function Insert_(ByVal GN_Person_ID_ As Long _
                          , ByVal Note_ As String _
                          , ByVal FDateReminder_ As String _
                          , ByVal RowDesc_ As String _
                          , ByVal UniqueIdentifierValue_ As String _
                            ) As Boolean
        Dim ReturnVal As Boolean = False
        ' Created up front so the Finally block has a command to dispose even if building the real
        ' one throws.
        Dim cmdInsert_ As New SqlClient.SqlCommand
        Try
            Dim CurrentCompanyID_ As Integer = CurrentCompanyInfo_.RowID
            Dim CurrentUserID_ As Integer = CurrentUserInfo_.RowID
            Dim CurrentFDate_ As String = FarsiDate.strFarsiDate
            Dim CurrentFTime_ As String = Common.MyFormatTime()
            ' Cols and Vals are matched by index, so a new column needs its value at the same
            ' position in Vals.
            Dim Cols() As Object = {GN_Company_ID _
                                    , GN_Person_ID _
                                    , Note _
                                    , FDateReminder _
                                    , RowDesc _
                                    , InsertedBy _
                                    , FDateInsert _
                                    , FTimeInsert _
                                    , UniqueIdentifierValue _
                                   }
            Dim Vals() As Object = {CurrentCompanyID_ _
                                    , GN_Person_ID_ _
                                    , Note_ _
                                    , FDateReminder_ _
                                    , RowDesc_ _
                                    , CurrentUserID_ _
                                    , CurrentFDate_ _
                                    , CurrentFTime_ _
                                    , UniqueIdentifierValue_ _
                                   }
            cmdInsert_ = SQL_Builder.Build_Insert_Command(TableName_, Cols, Vals)
            cmdInsert_.Connection = Me.Connection_
            cmdInsert_.Transaction = Transaction_
            ' 300 seconds, replacing SqlCommand's 30-second default.
            cmdInsert_.CommandTimeout = 300
            cmdInsert_.ExecuteNonQuery()
            ReturnVal = True
        Catch SqlExp As SqlClient.SqlException
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = SqlExp.Message
                ' Joins the VB Err.Number and the SqlException ErrorCode into one text of the form
                ' "<Err.Number>/<ErrorCode>".
                .ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
                .ErrRutine = ClassFullName_ & "Insert_"
            End With
        Catch Exp As Exception
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Insert_"
            End With
        Finally
            cmdInsert_.Dispose()
        End Try
        Return ReturnVal
    End Function
    ''' <summary>
    ''' Rewrites the editable fields of the note identified by RowID_, stamps UpdatedBy and the
    ''' update date and time, and bumps RowUpdateVersion. Returns True only when at least one row
    ''' changed, so a RowID_ that matches nothing yields False while Err_ keeps whatever it held
    ''' before.
    ''' </summary>
    Public Function Update_(ByVal RowID_ As Long _
                            , ByVal Note_ As String _
                            , ByVal FDateReminder_ As String _
                            , ByVal RowDesc_ As String _
                                ) As Boolean
        Dim ReturnVal As Boolean = False
        Dim cmdUpdate_ As New SqlClient.SqlCommand
        Try
            Dim CurrentUserID_ As Integer = CurrentUserInfo_.RowID
            Dim CurrentFDate_ As String = FarsiDate.strFarsiDate
            Dim CurrentFTime_ As String = Common.MyFormatTime()
            ' These two values hold SQL expression text behind the <<Sql_Keyword>> prefix:
            ' GETDATE() for the server clock, and the current RowUpdateVersion plus one, so a row
            ' at version 4 moves to 5.
            Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
            Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (" & RowUpdateVersion & " + 1) "
            Dim Cols() As Object = {Note _
                                    , FDateReminder _
                                    , RowDesc _
                                    , UpdatedBy _
                                    , FDateUpdate _
                                    , FTimeUpdate _
                                    , UpdateServerDateTime _
                                    , RowUpdateVersion _
                                    }
            Dim Vals() As Object = {Note_ _
                                    , FDateReminder_ _
                                    , RowDesc_ _
                                    , CurrentUserID_ _
                                    , CurrentFDate_ _
                                    , CurrentFTime_ _
                                    , UpdateServerDateTime_ _
                                    , RowUpdateVersion_
                                    }
            ' The WHERE text names @RowID, which is bound only after the builder returns, so that
            ' parameter must be added before ExecuteNonQuery runs.
            cmdUpdate_ = SQL_Builder.Build_Update_Command(TableName_, Cols, Vals, "(RowID = @RowID)")
            cmdUpdate_.Connection = Me.Connection_
            cmdUpdate_.Transaction = Transaction_
            cmdUpdate_.Parameters.AddWithValue("@RowID", RowID_)
            If cmdUpdate_.ExecuteNonQuery > 0 Then ReturnVal = True
        Catch SqlExp As SqlClient.SqlException
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = SqlExp.Message
                .ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
                .ErrRutine = ClassFullName_ & "Update_"
            End With
        Catch Exp As Exception
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Update_"
            End With
        Finally
            cmdUpdate_.Dispose()
        End Try
        Return ReturnVal
    End Function
    ''' <summary>
    ''' Removes the note whose RowID equals RowID_. Returns True whenever no exception occurs, so a
    ''' RowID_ with no matching row still gives True.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Long) As Boolean
        Dim ReturnVal As Boolean = False
        Dim cmdDelete_ As New SqlClient.SqlCommand
        Try
            Dim Cols() As Object = {RowID}
            Dim Vals() As Object = {RowID_}
            cmdDelete_ = SQL_Builder.Build_Delete_Command(TableName_, Cols, Vals)
            cmdDelete_.Connection = Me.Connection_
            cmdDelete_.Transaction = Transaction_
            cmdDelete_.CommandTimeout = 300
            cmdDelete_.ExecuteNonQuery()
            ReturnVal = True
        Catch SqlExp As SqlClient.SqlException
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = SqlExp.Message
                .ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
                .ErrRutine = ClassFullName_ & "Delete_"
            End With
        Catch Exp As Exception
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Delete_"
            End With
        Finally
            cmdDelete_.Dispose()
        End Try
        Return ReturnVal
    End Function
    ''' <summary>
    ''' Returns the full row for RowID_ as a DataTable, which is empty when no row matches. Runs on
    ''' its own connection and does not take part in any transaction held by this instance.
    ''' </summary>
    Public Function Select_By_RowID( _
                        ByVal RowID_ As Long) As DataTable
        Dim dataset_ As New DataSet
        Dim myAdapter As New SqlClient.SqlDataAdapter
        Dim myConnection As New SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim mycommand As New SqlClient.SqlCommand
        Try
            myConnection.Open()
            mycommand = SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
            mycommand.Connection = myConnection
            ' 2000 seconds, far above the write commands' 300.
            mycommand.CommandTimeout = 2000
            mycommand.Parameters.AddWithValue("@RowID", RowID_)
            myAdapter.SelectCommand = mycommand
            myAdapter.Fill(dataset_)
        Catch SqlExp As SqlClient.SqlException
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = SqlExp.Message
                .ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
            ' Rethrown after recording, so callers get the exception instead of a table.
            Throw
        Catch Exp As Exception
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
            Throw
        Finally
            mycommand.Dispose()
            myAdapter.Dispose()
            ' Closed only if Open succeeded, so a failed open does not cause a second error here.
            If myConnection.State = ConnectionState.Open Then
                myConnection.Close()
            End If
        End Try
        ' Fill creates Tables(0) from the result schema even when the query returns no rows.
        Return dataset_.Tables(0)
    End Function

    ''' <summary>
    ''' Lists the current company's notes with the person's code and name and the names of the
    ''' inserting and updating users. A GN_Person_ID_ of -1 means any person. SearchDocs_ decides
    ''' whether FDate_1_ to FDate_2_ filters FDateReminder. Where_ is appended unchanged to an outer
    ''' query.
    ''' </summary>
    Public Function Select_All(ByVal IsActive_ As Enums.IsActive _
                               , ByVal GN_Person_ID_ As Long _
                               , ByVal SearchDocs_ As Enums.SearchDocs _
                               , ByVal FDate_1_ As String _
                               , ByVal FDate_2_ As String _
                               , ByVal Where_ As String _
                               ) As DataTable
        Dim dataset_ As New DataSet
        Dim myAdapter As New SqlClient.SqlDataAdapter
        Dim myConnection As New SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim mycommand As New SqlClient.SqlCommand
        Try
            Dim and_IsActive As String = ""
            ' IsActive.All adds no clause, and any value not listed also leaves it empty.
            Select Case IsActive_
                Case ERP_Common.Enums.IsActive.All
                    and_IsActive = ""
                Case ERP_Common.Enums.IsActive.Yes
                    and_IsActive = "and (A.IsActive=1)"
                Case ERP_Common.Enums.IsActive.No
                    and_IsActive = "and (A.IsActive=0)"
            End Select
            Dim s_Select As String = ""
            s_Select &= "SELECT A.*" & vbCrLf
            s_Select &= ",P.RowCode AS GN_Person_ID_C" & vbCrLf
            s_Select &= ",P.RowName AS GN_Person_ID_N" & vbCrLf
            s_Select &= ",U1.RowName AS InsertedBy_N" & vbCrLf
            s_Select &= ",U2.RowName AS UpdatedBy_N" & vbCrLf
            s_Select &= "FROM GN_PersonNote A " & vbCrLf
            s_Select &= "LEFT JOIN GN_Person P ON A.GN_Person_ID = P.RowID" & vbCrLf
            s_Select &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
            s_Select &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf

            s_Select &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            ' -1 means all persons; the @GN_Person_ID parameter is still bound below but goes
            ' unreferenced.
            If GN_Person_ID_ <> -1 Then
                s_Select &= "AND (A.GN_Person_ID = @GN_Person_ID)" & vbCrLf
            End If
            ' Only AccountingDoc_DateBuy adds a date filter, and BETWEEN includes both bounds;
            ' CostCenterDate, All and any other value add nothing.
            Select Case SearchDocs_
                Case ERP_Common.Enums.SearchDocs.AccountingDoc_DateBuy
                    s_Select &= "AND (A.FDateReminder BETWEEN @FDate_1 AND @FDate_2 )" & vbCrLf
                Case ERP_Common.Enums.SearchDocs.CostCenterDate
                Case ERP_Common.Enums.SearchDocs.All
            End Select
            s_Select &= and_IsActive & vbCrLf

            Dim str_Sql As String = ""
            ' READ UNCOMMITTED lets the list include rows from transactions not yet committed
            ' instead of waiting on their locks.
            str_Sql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            str_Sql &= "SELECT * FROM " & vbCrLf
            ' Wrapping the query as Q lets Where_ filter on alias columns such as GN_Person_ID_N.
            ' Because Where_ follows WHERE (1=1), it must be empty or start with AND, e.g. "AND
            ' Q.InsertedBy_N = N'x'".
            str_Sql &= "(" & s_Select & ")Q" & vbCrLf
            str_Sql &= "WHERE (1=1) " & vbCrLf
            str_Sql &= Where_ & vbCrLf
            str_Sql &= vbCrLf

            myConnection.Open()
            mycommand.Connection = myConnection
            mycommand.CommandType = CommandType.Text
            mycommand.CommandText = str_Sql


            ' All four parameters are always bound; SQL Server accepts parameters that the command
            ' text does not reference.
            With mycommand.Parameters
                .AddWithValue("@GN_Company_ID", ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID)
                .AddWithValue("@GN_Person_ID", GN_Person_ID_)
                .AddWithValue("@FDate_1", FDate_1_)
                .AddWithValue("@FDate_2", FDate_2_)
            End With

            myAdapter.SelectCommand = mycommand
            myAdapter.Fill(dataset_)
        Catch SqlExp As SqlClient.SqlException
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = SqlExp.Message
                .ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_All"
            End With
            Throw
        Catch Exp As Exception
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_All"
            End With
            Throw
        Finally
            mycommand.Dispose()
            myAdapter.Dispose()
            If myConnection.State = ConnectionState.Open Then
                myConnection.Close()
            End If
        End Try
        Return dataset_.Tables(0)
    End Function
    ''' <summary>
    ''' ReturnVal is set to True before the check, so every RowID_ is reported as editable and the
    ''' message branch is not taken; the only other effect is clearing Err_.
    ''' </summary>
    Public Function CanEdit(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
        Dim ReturnVal As Boolean = False
        ERP_Common.PublicVariables.Err_.ClearErr()
        ReturnVal = True
        If ReturnVal = False And IsShowErrMsg_ = True Then
            ERP_Common.PublicVariables.Err_.MsgErr()
        End If
        Return ReturnVal
    End Function

    ''' <summary>
    ''' Works the same way as CanEdit: True for every RowID_, and Err_ is cleared as a side effect.
    ''' </summary>
    Public Function CanDelete(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
        Dim ReturnVal As Boolean = False
        ERP_Common.PublicVariables.Err_.ClearErr()
        ReturnVal = True
        If ReturnVal = False And IsShowErrMsg_ = True Then
            ERP_Common.PublicVariables.Err_.MsgErr()
        End If
        Return ReturnVal
    End Function
End Class
End Namespace
