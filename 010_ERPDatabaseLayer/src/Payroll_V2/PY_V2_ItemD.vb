Imports System.Data.SqlClient
Imports ERP_Common


Namespace Payroll_V2
Public Class PY_V2_ItemD

    ''' <summary>
    ''' Prefix for the ErrRutine text recorded in PublicVariables.Err_; each write method and
    ''' Select_By_RowID/Select_All append their own name to it.
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Payroll.PY_V2_ItemD."
    ''' <summary>
    ''' Table name passed to the SQL builder by the insert, update, delete and Select_By_RowID
    ''' methods; the hand-written queries below spell the table name out instead of using this
    ''' constant.
    ''' </summary>
    Public Const TableName_ As String = "PY_V2_ItemD"

    ''' <summary>
    ''' Column names of the table, used as the field lists for the builder calls so that the field
    ''' arrays and the database columns agree on spelling.
    ''' </summary>
    Public Const RowID As String = "RowID"
    Public Const GN_Company_ID As String = "GN_Company_ID"
    Public Const PY_V2_Item_ID As String = "PY_V2_Item_ID"
    Public Const PY_V2_Item_ID_2 As String = "PY_V2_Item_ID_2"
    Public Const Coefficient As String = "Coefficient"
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
    ''' Transaction used by the write methods; the select methods ignore it and run outside it.
    ''' </summary>
    Private Transaction_ As SqlTransaction
    Public Property Transaction() As SqlTransaction
        Get
            Return Me.Transaction_
        End Get
        Set(ByVal Value As SqlTransaction)
            Me.Transaction_ = Value
        End Set
    End Property

    ''' <summary>
    ''' Connection used only by Insert_, Update_, Delete_ and Delete_By_PY_V2_Item_ID; it must
    ''' already be open, and it must match Transaction_ when a transaction is set.
    ''' </summary>
    Private Connection_ As SqlConnection
    Public Property Connection() As SqlConnection
        Get
            Return Me.Connection_
        End Get
        Set(ByVal Value As SqlConnection)
            Me.Connection_ = Value
        End Set
    End Property

    ''' <summary>
    ''' Supplies the open connection and optional transaction for the write methods, so several
    ''' writes can be committed or rolled back together by the caller.
    ''' </summary>
    Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
        Me.Transaction_ = _Transaction
        Me.Connection_ = _Connection
    End Sub
    ''' <summary>
    ''' Leaves Connection_ and Transaction_ as Nothing; the select and CanEdit/CanDelete methods
    ''' still work, but a write with no connection fails when it executes, is caught, and returns
    ''' False until the Connection property is set.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Adds one detail row linking PY_V2_Item_ID_ to PY_V2_Item_ID_2_ with a coefficient; returns
    ''' True when the command runs and False on any exception, with the reason left in
    ''' PublicVariables.Err_ rather than thrown.
    ''' </summary>
    Public Function Insert_(ByVal PY_V2_Item_ID_ As Int64 _
            , ByVal PY_V2_Item_ID_2_ As Int64 _
            , ByVal Coefficient_ As Decimal _
            , ByVal RowDesc_ As String _
            , ByVal UniqueIdentifierValue_ As String _
            ) As Boolean

        ' Preset to False so every exit through a Catch block reports failure.
        Insert_ = False
        Dim Cmd As New SqlClient.SqlCommand
        Try

            ' Company and user come from the shared session state, not from the caller, so a row
            ' is always stamped with the currently selected company and logged-in user.
            Dim MyCompanyID As Integer = PublicVariables.CurrentCompanyInfo_.RowID
            Dim MyCurrentUserID As Integer = PublicVariables.CurrentUserInfo_.RowID
            ' Date and time are produced here as strings on the client side, separate from the
            ' server-side timestamp columns.
            Dim MyStrFarsiDate As String = WelmeviaLibrary.FarsiDate.strFarsiDate
            Dim MyFTimeInsert As String = WelmeviaLibrary.Common.Common.MyFormatTime()

            ' Fields_ and Values_ are kept in the same order and length so each column lines up
            ' with its value; adding a column means adding it at the same position in both arrays.
            Dim Fields_ As Object() = {GN_Company_ID _
                                       , PY_V2_Item_ID _
                                       , PY_V2_Item_ID_2 _
                                       , Coefficient _
                                       , RowDesc _
                                       , UniqueIdentifierValue _
                                       , InsertedBy _
                                       , FDateInsert _
                                       , FTimeInsert _
                                       }

            ' IsActive, RowUpdateVersion and InsertServerDateTime are not in the insert list, so
            ' their values come from the table rather than from this method.
            Dim Values_ As Object() = {MyCompanyID _
                                       , PY_V2_Item_ID_ _
                                       , PY_V2_Item_ID_2_ _
                                       , Coefficient_ _
                                       , RowDesc_ _
                                       , UniqueIdentifierValue_ _
                                       , MyCurrentUserID _
                                       , MyStrFarsiDate _
                                       , MyFTimeInsert _
                                       }


            ' The builder returns a new command that replaces the one created above; the Finally
            ' block disposes this returned command.
            Cmd = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Insert_Command(PY_V2_ItemD.TableName_, Fields_, Values_)

            ' Connection and transaction are attached after building because the builder only
            ' produces the SQL text and its values.
            Cmd.Connection = Me.Connection_
            Cmd.Transaction = Me.Transaction_
            Cmd.ExecuteNonQuery()

            ' Reached only when ExecuteNonQuery returns without throwing.
            Insert_ = True
        Catch sqlExcp As SqlException

            PublicVariables.Err_.ErrDesc = sqlExcp.Message
            PublicVariables.Err_.ErrNumber = Err.Number.ToString & "/" & sqlExcp.ErrorCode.ToString
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Insert_"

        Catch excp As Exception

            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number.ToString
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Insert_"

        Finally
            Cmd.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Rewrites the editable columns of the row with RowID_; the company, creator and unique
    ''' identifier columns are not in the field list, so they keep their inserted values.
    ''' </summary>
    Public Function Update_(ByVal RowID_ As Int64 _
            , ByVal PY_V2_Item_ID_ As Int64 _
            , ByVal PY_V2_Item_ID_2_ As Int64 _
            , ByVal Coefficient_ As Decimal _
            , ByVal RowDesc_ As String _
            , ByVal IsActive_ As Boolean _
            ) As Boolean

        ' Same return convention as Insert_: False on any caught exception, with details in
        ' PublicVariables.Err_.
        Update_ = False
        Dim Cmd As New SqlClient.SqlCommand
        Try

            Dim MyCurrentUserID As Integer = PublicVariables.CurrentUserInfo_.RowID
            Dim MyStrFarsiDate As String = WelmeviaLibrary.FarsiDate.strFarsiDate
            Dim MyFTimeUpdate As String = WelmeviaLibrary.Common.Common.MyFormatTime()
            ' These two values are strings that carry the marker text ahead of a SQL expression;
            ' the expressions use the server clock and the row's current RowUpdateVersion plus
            ' one, so each successful update raises the version by one.
            Dim MyUpdateServerDateTime As String = "<<Sql_Keyword>> GETDATE() "
            Dim MyRowUpdateVersion As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

            ' Order must match Values_ position by position, as in Insert_.
            Dim Fields_ As Object() = {PY_V2_Item_ID _
                                   , PY_V2_Item_ID_2 _
                                   , Coefficient _
                                   , IsActive _
                                   , RowDesc _
                                   , UpdatedBy _
                                   , FDateUpdate _
                                   , FTimeUpdate _
                                   , UpdateServerDateTime _
                                   , RowUpdateVersion _
                                   }

            Dim Values_ As Object() = {PY_V2_Item_ID_ _
                                   , PY_V2_Item_ID_2_ _
                                   , Coefficient_ _
                                   , IsActive_ _
                                   , RowDesc_ _
                                   , MyCurrentUserID _
                                   , MyStrFarsiDate _
                                   , MyFTimeUpdate _
                                   , MyUpdateServerDateTime _
                                   , MyRowUpdateVersion _
                                   }

            ' The row filter is written as a parameter placeholder; its value is added to the
            ' built command after it is returned.
            Dim WhereClause As String = "(RowID = @RowID)"

            Cmd = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Update_Command(PY_V2_ItemD.TableName_, Fields_, Values_, WhereClause)

            Cmd.Connection = Me.Connection_
            Cmd.Transaction = Me.Transaction_
            ' Added after building and before executing; without it the command fails on the
            ' undeclared @RowID.
            Cmd.Parameters.AddWithValue("@RowID", RowID_)
            ' The affected-row count is not checked, so a RowID that matches nothing still returns
            ' True; CanEdit is the way to test for existence first.
            Cmd.ExecuteNonQuery()

            Update_ = True
        Catch SqlExcp As SqlException

            PublicVariables.Err_.ErrDesc = SqlExcp.Message
            PublicVariables.Err_.ErrNumber = Err.Number.ToString & "/" & SqlExcp.ErrorCode.ToString
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_"

        Catch excp As Exception

            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number.ToString
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_"

        Finally
            Cmd.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Deletes the single row whose RowID column equals RowID_, using the builder's field/value
    ''' pair as the match condition; returns True when the command runs, even if no row matched.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Int64) As Boolean

        Delete_ = False
        Dim Cmd As New SqlClient.SqlCommand
        Try

            Dim Fields_ As Object() = {RowID}
            Dim Values_ As Object() = {RowID_}

            Cmd = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Delete_Command(PY_V2_ItemD.TableName_, Fields_, Values_)

            Cmd.Connection = Me.Connection_
            Cmd.Transaction = Me.Transaction_
            Cmd.ExecuteNonQuery()

            Delete_ = True
        Catch sqlExcp As SqlException

            PublicVariables.Err_.ErrDesc = sqlExcp.Message
            PublicVariables.Err_.ErrNumber = Err.Number.ToString & "/" & sqlExcp.ErrorCode.ToString
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Delete_"

        Catch excp As Exception

            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number.ToString
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Delete_"

        Finally
            Cmd.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Deletes every detail row whose PY_V2_Item_ID equals the argument, that is, all links
    ''' recorded under one parent item, in one statement; zero matching rows still returns True.
    ''' </summary>
    Public Function Delete_By_PY_V2_Item_ID(ByVal PY_V2_Item_ID_ As Int64) As Boolean

        Delete_By_PY_V2_Item_ID = False
        Dim Cmd As New SqlClient.SqlCommand
        Try

            Dim Fields_ As Object() = {PY_V2_Item_ID}
            Dim Values_ As Object() = {PY_V2_Item_ID_}

            Cmd = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Delete_Command(PY_V2_ItemD.TableName_, Fields_, Values_)

            Cmd.Connection = Me.Connection_
            Cmd.Transaction = Me.Transaction_
            Cmd.ExecuteNonQuery()

            Delete_By_PY_V2_Item_ID = True
        Catch sqlExcp As SqlException

            PublicVariables.Err_.ErrDesc = sqlExcp.Message
            PublicVariables.Err_.ErrNumber = Err.Number.ToString & "/" & sqlExcp.ErrorCode.ToString
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Delete_By_PY_V2_Item_ID"

        Catch excp As Exception

            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number.ToString
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Delete_By_PY_V2_Item_ID"

        Finally
            Cmd.Dispose()
        End Try

    End Function

    'NOTE - SELECT *

    Public Function Select_By_RowID(ByVal RowID_ As Int64) As DataTable

        ' Unlike the write methods, each select opens and closes its own connection from
        ' PublicVariables.CnString, so it does not see or join Transaction_.
        Dim Ds As New DataSet
        Dim Da As New SqlDataAdapter
        Dim Cn As New SqlConnection(PublicVariables.CnString)
        Dim Cmd As New SqlClient.SqlCommand
        Try
            Cn.Open()
            ' The builder supplies the SELECT over all columns with this filter; the parameter
            ' value is added afterwards.
            Cmd = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_SelectAll_Command(PY_V2_ItemD.TableName_, "RowID = @RowID")
            Cmd.Connection = Cn
            Cmd.Parameters.AddWithValue("@RowID", RowID_)
            Da.SelectCommand = Cmd
            ' Fill puts the result in the first table of the DataSet, which is what the method
            ' returns; no match gives an empty table, not Nothing.
            Da.Fill(Ds)
        Catch SqlExcp As SqlException
            PublicVariables.Err_.ErrDesc = SqlExcp.Message
            PublicVariables.Err_.ErrNumber = Err.Number.ToString & "/" & SqlExcp.ErrorCode.ToString
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
            ' Select methods record the error and then rethrow, so unlike the write methods their
            ' callers receive the exception.
            Throw
        Catch excp As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number.ToString
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
            Throw
        Finally
            Cmd.Dispose()
            Da.Dispose()
            ' Only closes when Open succeeded; a failed Open leaves the connection closed and this
            ' check skips it.
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try
        Return Ds.Tables(0)

    End Function
    ''' <summary>
    ''' Returns the detail rows under one parent item (PY_V2_Item_ID_) whose linked item
    ''' (PY_V2_Item_ID_2) has the given PY_V2_Fix_ItemType2_ID, for the current company, with the
    ''' linked item's name and the names of the users who inserted and updated each row.
    ''' </summary>
    Public Function Select_All(ByVal IsActive_ As Enums.IsActive, _
                                ByVal PY_V2_Fix_ItemType2_ID_ As Integer, _
                                ByVal PY_V2_Item_ID_ As Int64, _
                                ByVal Where_ As String, _
                                ByVal SortFileds_ As String) As DataTable


        Dim Ds As New DataSet
        Dim Da As New SqlDataAdapter
        Dim Cn As New SqlConnection(PublicVariables.CnString)
        Dim Cmd As New SqlClient.SqlCommand
        Try

            ' Maps the IsActive enum to an extra condition; All, and any value not listed, leave
            ' the string empty so no activity filter is applied.
            Dim SqlIsActive_ As String = ""
            Select Case IsActive_
                Case Enums.IsActive.All : SqlIsActive_ = ""
                Case Enums.IsActive.Active : SqlIsActive_ = "and (A.IsActive=1)"
                Case Enums.IsActive.InActive : SqlIsActive_ = "and (A.IsActive=0)"
            End Select

            ' Inner query: A is the detail row, I2 is the item it points to, and U1/U2 resolve the
            ' user ids to names under the _N column aliases.
            Dim Sql_Part_1 As String = ""
            Sql_Part_1 = Sql_Part_1 & "SELECT A.*" & vbCrLf
            Sql_Part_1 = Sql_Part_1 & ",I2.RowName AS PY_V2_Item_ID_2_N" & vbCrLf
            Sql_Part_1 = Sql_Part_1 & ",U1.RowName AS InsertedBy_N" & vbCrLf
            Sql_Part_1 = Sql_Part_1 & ",U2.RowName AS UpdatedBy_N" & vbCrLf
            Sql_Part_1 = Sql_Part_1 & "FROM PY_V2_ItemD A " & vbCrLf
            Sql_Part_1 = Sql_Part_1 & "LEFT JOIN PY_V2_Item I2 ON A.PY_V2_Item_ID_2 = I2.RowID" & vbCrLf
            Sql_Part_1 = Sql_Part_1 & "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
            Sql_Part_1 = Sql_Part_1 & "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
            Sql_Part_1 = Sql_Part_1 & "WHERE (1=1)" & vbCrLf
            Sql_Part_1 = Sql_Part_1 & "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            Sql_Part_1 = Sql_Part_1 & "AND (A.PY_V2_Item_ID = @PY_V2_Item_ID)" & vbCrLf
            ' Testing a column of the LEFT JOINed I2 in WHERE drops detail rows whose linked item
            ' is missing, because a NULL comparison is never true.
            Sql_Part_1 = Sql_Part_1 & "AND (I2.PY_V2_Fix_ItemType2_ID = @PY_V2_Fix_ItemType2_ID)" & vbCrLf
            Sql_Part_1 = Sql_Part_1 & SqlIsActive_ & vbCrLf

            ' Outer query wraps the inner one as Q so Where_ and the sort can use the computed
            ' aliases such as PY_V2_Item_ID_2_N, which are not visible inside the inner WHERE.
            Dim Sql_Part_2 As String = ""
            ' Sent as part of the same batch, so this read can return uncommitted changes made by
            ' other sessions and does not wait on their locks.
            Sql_Part_2 = Sql_Part_2 & " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Sql_Part_2 = Sql_Part_2 & "SELECT * FROM " & vbCrLf
            Sql_Part_2 = Sql_Part_2 & "(" & Sql_Part_1 & ")Q" & vbCrLf
            Sql_Part_2 = Sql_Part_2 & "WHERE (1=1) " & vbCrLf
            ' Where_ follows WHERE (1=1) directly, so it must be empty or start with AND, as in
            ' "AND (Coefficient > 1)".
            Sql_Part_2 = Sql_Part_2 & Where_ & vbCrLf
            ' SortFileds_ must not be Nothing because .Trim is called on it; an empty or blank
            ' string falls back to ascending RowID.
            If SortFileds_.Trim.Length > 0 Then
                Sql_Part_2 = Sql_Part_2 & "ORDER BY " & SortFileds_ & vbCrLf
            Else
                Sql_Part_2 = Sql_Part_2 & "ORDER BY RowID ASC" & vbCrLf
            End If
            Cn.Open()
            With Cmd
                .Connection = Cn
                .CommandType = CommandType.Text
                .CommandText = Sql_Part_2
                ' Parameter names, not their order, bind these values, so the order of
                ' AddWithValue calls does not matter.
                With .Parameters
                    .AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    .AddWithValue("@PY_V2_Item_ID", PY_V2_Item_ID_)
                    .AddWithValue("@PY_V2_Fix_ItemType2_ID", PY_V2_Fix_ItemType2_ID_)
                End With
            End With
            Da.SelectCommand = Cmd
            Da.Fill(Ds)
        Catch SqlExcp As SqlException
            PublicVariables.Err_.ErrDesc = SqlExcp.Message
            PublicVariables.Err_.ErrNumber = Err.Number.ToString & "/" & SqlExcp.ErrorCode.ToString
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_All"
            Throw
        Catch excp As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number.ToString
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_All"
            Throw
        Finally
            Cmd.Dispose()
            Da.Dispose()
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try
        Return Ds.Tables(0)

    End Function


    ''' <summary>
    ''' Same query as Select_All, except that the linked item is filtered on PY_V2_Fix_ItemType_ID
    ''' instead of PY_V2_Fix_ItemType2_ID.
    ''' </summary>
    Public Function Select_All_2(ByVal IsActive_ As Enums.IsActive, _
                              ByVal PY_V2_Fix_ItemType_ID_ As Integer, _
                              ByVal PY_V2_Item_ID_ As Int64, _
                              ByVal Where_ As String, _
                              ByVal SortFileds_ As String) As DataTable


        Dim Ds As New DataSet
        Dim Da As New SqlDataAdapter
        Dim Cn As New SqlConnection(PublicVariables.CnString)
        Dim Cmd As New SqlClient.SqlCommand
        Try

            Dim SqlIsActive_ As String = ""
            Select Case IsActive_
                Case Enums.IsActive.All : SqlIsActive_ = ""
                Case Enums.IsActive.Active : SqlIsActive_ = "and (A.IsActive=1)"
                Case Enums.IsActive.InActive : SqlIsActive_ = "and (A.IsActive=0)"
            End Select

            Dim Sql_Part_1 As String = ""
            Sql_Part_1 = Sql_Part_1 & "SELECT A.*" & vbCrLf
            Sql_Part_1 = Sql_Part_1 & ",I2.RowName AS PY_V2_Item_ID_2_N" & vbCrLf
            Sql_Part_1 = Sql_Part_1 & ",U1.RowName AS InsertedBy_N" & vbCrLf
            Sql_Part_1 = Sql_Part_1 & ",U2.RowName AS UpdatedBy_N" & vbCrLf
            Sql_Part_1 = Sql_Part_1 & "FROM PY_V2_ItemD A " & vbCrLf
            Sql_Part_1 = Sql_Part_1 & "LEFT JOIN PY_V2_Item I2 ON A.PY_V2_Item_ID_2 = I2.RowID" & vbCrLf
            Sql_Part_1 = Sql_Part_1 & "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
            Sql_Part_1 = Sql_Part_1 & "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
            Sql_Part_1 = Sql_Part_1 & "WHERE (1=1)" & vbCrLf
            Sql_Part_1 = Sql_Part_1 & "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            Sql_Part_1 = Sql_Part_1 & "AND (A.PY_V2_Item_ID = @PY_V2_Item_ID)" & vbCrLf
            ' The only difference in the SQL from Select_All; the rest of the query, the filters
            ' and the sorting behave the same way.
            Sql_Part_1 = Sql_Part_1 & "AND (I2.PY_V2_Fix_ItemType_ID = @PY_V2_Fix_ItemType_ID)" & vbCrLf
            Sql_Part_1 = Sql_Part_1 & SqlIsActive_ & vbCrLf

            Dim Sql_Part_2 As String = ""
            Sql_Part_2 = Sql_Part_2 & " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Sql_Part_2 = Sql_Part_2 & "SELECT * FROM " & vbCrLf
            Sql_Part_2 = Sql_Part_2 & "(" & Sql_Part_1 & ")Q" & vbCrLf
            Sql_Part_2 = Sql_Part_2 & "WHERE (1=1) " & vbCrLf
            Sql_Part_2 = Sql_Part_2 & Where_ & vbCrLf
            If SortFileds_.Trim.Length > 0 Then
                Sql_Part_2 = Sql_Part_2 & "ORDER BY " & SortFileds_ & vbCrLf
            Else
                Sql_Part_2 = Sql_Part_2 & "ORDER BY RowID ASC" & vbCrLf
            End If
            Cn.Open()
            With Cmd
                .Connection = Cn
                .CommandType = CommandType.Text
                .CommandText = Sql_Part_2
                With .Parameters
                    .AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    .AddWithValue("@PY_V2_Item_ID", PY_V2_Item_ID_)
                    .AddWithValue("@PY_V2_Fix_ItemType_ID", PY_V2_Fix_ItemType_ID_)
                End With
            End With
            Da.SelectCommand = Cmd
            Da.Fill(Ds)
        Catch SqlExcp As SqlException
            PublicVariables.Err_.ErrDesc = SqlExcp.Message
            PublicVariables.Err_.ErrNumber = Err.Number.ToString & "/" & SqlExcp.ErrorCode.ToString
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_All"
            Throw
        Catch excp As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number.ToString
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_All"
            Throw
        Finally
            Cmd.Dispose()
            Da.Dispose()
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try
        Return Ds.Tables(0)

    End Function

    'NOTE - PY_V2_ItemD
    Public Function Select_For_PY_V2_ItemD_1(ByVal IsActive_ As Enums.IsActive, _
                                ByVal PY_V2_Fix_ItemType2_ID_ As Integer, _
                                ByVal PY_V2_Item_ID_ As Int64, _
                                ByVal Where_ As String, _
                                ByVal SortFileds_ As String) As DataTable


        Dim Ds As New DataSet
        Dim Da As New SqlDataAdapter
        Dim Cn As New SqlConnection(PublicVariables.CnString)
        Dim Cmd As New SqlClient.SqlCommand
        Try

            ' Here the activity filter applies to the items (alias A is PY_V2_Item), not to the
            ' detail rows.
            Dim SqlIsActive_ As String = ""
            Select Case IsActive_
                Case Enums.IsActive.All : SqlIsActive_ = ""
                Case Enums.IsActive.Active : SqlIsActive_ = "and (A.IsActive=1)"
                Case Enums.IsActive.InActive : SqlIsActive_ = "and (A.IsActive=0)"
            End Select

            Dim Sql_Part_1 As String = ""
            Sql_Part_1 = Sql_Part_1 & "SELECT A.*" & vbCrLf
            ' COUNT cast to BIT turns any number of matching links into 1 and none into 0; for
            ' example, an item linked twice under the parent gives IsExistInItemD = 1, and an
            ' unlinked one gives 0.
            Sql_Part_1 = Sql_Part_1 & ",IsExistInItemD = (SELECT CAST(COUNT(*) AS BIT) FROM PY_V2_ItemD PV2ID WHERE (PV2ID.PY_V2_Item_ID = @PY_V2_Item_ID) AND (PV2ID.PY_V2_Item_ID_2 = A.RowID)) " & vbCrLf
            Sql_Part_1 = Sql_Part_1 & "FROM PY_V2_Item A " & vbCrLf
            Sql_Part_1 = Sql_Part_1 & "LEFT JOIN PY_V2_Fix_ItemType FIT ON A.PY_V2_Fix_ItemType_ID = FIT.RowID" & vbCrLf
            Sql_Part_1 = Sql_Part_1 & "LEFT JOIN PY_V2_Fix_ItemType2 FIT2 ON A.PY_V2_Fix_ItemType2_ID = FIT2.RowID" & vbCrLf
            Sql_Part_1 = Sql_Part_1 & "WHERE (1=1)" & vbCrLf
            Sql_Part_1 = Sql_Part_1 & "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            ' @PY_V2_Item_ID is used only inside the subquery, so every item of this type is
            ' returned whether or not it is linked; the flag tells which ones are.
            Sql_Part_1 = Sql_Part_1 & "AND (A.PY_V2_Fix_ItemType2_ID = @PY_V2_Fix_ItemType2_ID)" & vbCrLf
            Sql_Part_1 = Sql_Part_1 & SqlIsActive_ & vbCrLf

            Dim Sql_Part_2 As String = ""
            Sql_Part_2 = Sql_Part_2 & " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Sql_Part_2 = Sql_Part_2 & "SELECT * FROM " & vbCrLf
            Sql_Part_2 = Sql_Part_2 & "(" & Sql_Part_1 & ")Q" & vbCrLf
            Sql_Part_2 = Sql_Part_2 & "WHERE (1=1) " & vbCrLf
            Sql_Part_2 = Sql_Part_2 & Where_ & vbCrLf
            ' Default order is SortIndex ascending, a column coming from the item rows through
            ' A.*.
            If SortFileds_.Trim.Length > 0 Then
                Sql_Part_2 = Sql_Part_2 & "ORDER BY " & SortFileds_ & vbCrLf
            Else
                Sql_Part_2 = Sql_Part_2 & "ORDER BY SortIndex ASC" & vbCrLf
            End If
            Cn.Open()
            With Cmd
                .Connection = Cn
                .CommandType = CommandType.Text
                .CommandText = Sql_Part_2
                With .Parameters
                    .AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    .AddWithValue("@PY_V2_Fix_ItemType2_ID", PY_V2_Fix_ItemType2_ID_)
                    .AddWithValue("@PY_V2_Item_ID", PY_V2_Item_ID_)
                End With
            End With
            Da.SelectCommand = Cmd
            Da.Fill(Ds)
        Catch SqlExcp As SqlException
            PublicVariables.Err_.ErrDesc = SqlExcp.Message
            PublicVariables.Err_.ErrNumber = Err.Number.ToString & "/" & SqlExcp.ErrorCode.ToString
            PublicVariables.Err_.ErrRutine = ClassFullName_
            Throw
        Catch excp As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number.ToString
            PublicVariables.Err_.ErrRutine = ClassFullName_
            Throw
        Finally
            Cmd.Dispose()
            Da.Dispose()
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try
        Return Ds.Tables(0)

    End Function

    'NOTE - PY_V2_ItemD
    Public Function Select_For_PY_V2_ItemD_2(ByVal IsActive_ As Enums.IsActive, _
                               ByVal PY_V2_Fix_ItemType_ID_ As Integer, _
                               ByVal PY_V2_Item_ID_ As Int64, _
                               ByVal Where_ As String, _
                               ByVal SortFileds_ As String) As DataTable


        Dim Ds As New DataSet
        Dim Da As New SqlDataAdapter
        Dim Cn As New SqlConnection(PublicVariables.CnString)
        Dim Cmd As New SqlClient.SqlCommand
        Try

            Dim SqlIsActive_ As String = ""
            Select Case IsActive_
                Case Enums.IsActive.All : SqlIsActive_ = ""
                Case Enums.IsActive.Active : SqlIsActive_ = "and (A.IsActive=1)"
                Case Enums.IsActive.InActive : SqlIsActive_ = "and (A.IsActive=0)"
            End Select

            Dim Sql_Part_1 As String = ""
            Sql_Part_1 = Sql_Part_1 & "SELECT A.*" & vbCrLf
            ' The scalar subquery gives NULL for items with no link under the parent; if two
            ' detail rows link the same pair, SQL Server raises an error, so the query relies on
            ' at most one row per parent and linked item.
            Sql_Part_1 = Sql_Part_1 & ",PY_V2_ItemD__Coefficient = (SELECT PV2ID.Coefficient FROM PY_V2_ItemD PV2ID WHERE (PV2ID.PY_V2_Item_ID = @PY_V2_Item_ID) AND (PV2ID.PY_V2_Item_ID_2 = A.RowID)) " & vbCrLf
            Sql_Part_1 = Sql_Part_1 & "FROM PY_V2_Item A " & vbCrLf
            Sql_Part_1 = Sql_Part_1 & "LEFT JOIN PY_V2_Fix_ItemType FIT ON A.PY_V2_Fix_ItemType_ID = FIT.RowID" & vbCrLf
            Sql_Part_1 = Sql_Part_1 & "LEFT JOIN PY_V2_Fix_ItemType2 FIT2 ON A.PY_V2_Fix_ItemType2_ID = FIT2.RowID" & vbCrLf
            Sql_Part_1 = Sql_Part_1 & "WHERE (1=1)" & vbCrLf
            Sql_Part_1 = Sql_Part_1 & "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            ' Unlike Select_All_2, this tests the item's own type column, so no join is needed for
            ' the filter.
            Sql_Part_1 = Sql_Part_1 & "AND (A.PY_V2_Fix_ItemType_ID = @PY_V2_Fix_ItemType_ID)" & vbCrLf
            Sql_Part_1 = Sql_Part_1 & SqlIsActive_ & vbCrLf

            Dim Sql_Part_2 As String = ""
            Sql_Part_2 = Sql_Part_2 & " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Sql_Part_2 = Sql_Part_2 & "SELECT * FROM " & vbCrLf
            Sql_Part_2 = Sql_Part_2 & "(" & Sql_Part_1 & ")Q" & vbCrLf
            Sql_Part_2 = Sql_Part_2 & "WHERE (1=1) " & vbCrLf
            Sql_Part_2 = Sql_Part_2 & Where_ & vbCrLf
            If SortFileds_.Trim.Length > 0 Then
                Sql_Part_2 = Sql_Part_2 & "ORDER BY " & SortFileds_ & vbCrLf
            Else
                Sql_Part_2 = Sql_Part_2 & "ORDER BY SortIndex ASC" & vbCrLf
            End If
            Cn.Open()
            With Cmd
                .Connection = Cn
                .CommandType = CommandType.Text
                .CommandText = Sql_Part_2
                With .Parameters
                    .AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    .AddWithValue("@PY_V2_Fix_ItemType_ID", PY_V2_Fix_ItemType_ID_)
                    .AddWithValue("@PY_V2_Item_ID", PY_V2_Item_ID_)
                End With
            End With
            Da.SelectCommand = Cmd
            Da.Fill(Ds)
        Catch SqlExcp As SqlException
            PublicVariables.Err_.ErrDesc = SqlExcp.Message
            PublicVariables.Err_.ErrNumber = Err.Number.ToString & "/" & SqlExcp.ErrorCode.ToString
            PublicVariables.Err_.ErrRutine = ClassFullName_
            Throw
        Catch excp As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number.ToString
            PublicVariables.Err_.ErrRutine = ClassFullName_
            Throw
        Finally
            Cmd.Dispose()
            Da.Dispose()
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try
        Return Ds.Tables(0)

    End Function

    ''' <summary>
    ''' Reports whether the row still exists; existence is the only condition checked, and the
    ''' lookup runs on a separate connection, outside any transaction set on this object.
    ''' </summary>
    Public Function CanEdit(ByVal RowID_ As Int64, ByVal IsShowErrMsg_ As Boolean) As Boolean

        CanEdit = False
        ' Clears earlier error state first so a stale ErrDesc from another call is not shown.
        PublicVariables.Err_.ClearErr()

        ' Select_By_RowID rethrows on database errors, so a failed lookup escapes this method as
        ' an exception instead of returning False.
        If Select_By_RowID(RowID_).Rows.Count = 0 Then
            PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
        Else
            CanEdit = True
        End If

        ' The message box is shown only when the check fails and the caller asked for it;
        ' otherwise the reason stays in ErrDesc for the caller.
        If Not CanEdit And IsShowErrMsg_ Then PublicVariables.Err_.MsgErr()

    End Function

    ''' <summary>
    ''' Same existence check as CanEdit, with a delete-specific message; it does not check for other
    ''' rows that depend on this one.
    ''' </summary>
    Public Function CanDelete(ByVal RowID_ As Int64, ByVal IsShowErrMsg_ As Boolean) As Boolean

        CanDelete = False
        PublicVariables.Err_.ClearErr()

        If Select_By_RowID(RowID_).Rows.Count = 0 Then
            PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
        Else
            CanDelete = True
        End If

        ' As in CanEdit, the error is displayed only on failure and only when IsShowErrMsg_ is
        ' True.
        If Not CanDelete And IsShowErrMsg_ Then PublicVariables.Err_.MsgErr()

    End Function

End Class
End Namespace
