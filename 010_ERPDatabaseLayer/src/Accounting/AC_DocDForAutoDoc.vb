Option Strict Off
Option Explicit On

Imports ERP_Common.LanguageHelper
Imports System.Data.SqlClient
Imports WelmeviaLibrary.WelmeviaSQL
Imports WelmeviaLibrary
Imports ERP_Common
Imports WelmeviaLibrary.WelmeviaValidation
Imports WelmeviaLibrary.Common

Namespace Accounting

''' <summary>
''' Data-access class for the AC_DocDForAutoDoc table, combined with an in-memory DataTable (dt)
''' that stages articles before they are written. Database writes go through the caller-supplied
''' Connection and Transaction. The select methods instead open their own connection from
''' PublicVariables.CnString and close it when done.
''' </summary>
Public Class AC_DocDForAutoDoc

#Region "--- Class Scope Variables: ---"
    ''' <summary>
    ''' Prefix joined with a method name to fill ErrRutine in PublicVariables.Err_ when Delete_2 or
    ''' Select_AutoDoc_Articles catches an error.
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Accounting.AC_DocDForAutoDoc."
#End Region

#Region "--- Constants: ---"
    'All Tables in this file
    Public Const TableName_ As String = "AC_DocDForAutoDoc"

    'All Column()s
    Public Const RowID As String = "RowID"

    ''' <summary>
    ''' Each constant is used both as a SQL field name in the builder calls and as a column key in
    ''' dt, so renaming one changes both the generated SQL and the staging table.
    ''' </summary>
    Public Const GN_Company_ID As String = "GN_Company_ID"
    Public Const AC_FinancialYear_ID As String = "AC_FinancialYear_ID"
    Public Const AC_AccountTree_ID As String = "AC_AccountTree_ID"
    Public Const AC_AccountFloat_ID As String = "AC_AccountFloat_ID"
    Public Const AC_ExpenseCenter_ID As String = "AC_ExpenseCenter_ID"
    Public Const AC_Project_ID As String = "AC_Project_ID"
    Public Const GN_Fix_Systems_ID As String = "GN_Fix_Systems_ID"
    ''' <summary>
    ''' Callers never pass Tot: Insert_, Update_ and Update_2 compute it as the larger of BedTot and
    ''' BesTot.
    ''' </summary>
    Public Const Tot As String = "Tot"
    Public Const BedTot As String = "BedTot"
    Public Const BesTot As String = "BesTot"
    ''' <summary>
    ''' Position of the article inside its document. Select_AutoDoc_Articles sorts by it, and Add_dt
    ''' assigns the next value in dt.
    ''' </summary>
    Public Const SortInDocH As String = "SortInDocH"
    ''' <summary>
    ''' AC_Fix_AutoDoc_ID together with AutoDocID identifies the set of articles belonging to one
    ''' automatic document. Delete_2 and Select_AutoDoc_Articles filter on this pair, and Get_RowID
    ''' adds AutoDoc_Recognition to single out one article.
    ''' </summary>
    Public Const AC_Fix_AutoDoc_ID As String = "AC_Fix_AutoDoc_ID"
    Public Const AutoDoc_Recognition As String = "AutoDoc_Recognition"
    Public Const AutoDocID As String = "AutoDocID"
    ''' <summary>
    ''' These four flags are stored with each row exactly as given. No method here reads them to
    ''' allow or block an edit or a delete.
    ''' </summary>
    Public Const CanEdit_AC_AccountTree_ID As String = "CanEdit_AC_AccountTree_ID"
    Public Const CanEdit_Tot As String = "CanEdit_Tot"
    Public Const CanEdit_SortInDocH As String = "CanEdit_SortInDocH"
    Public Const CanDelete As String = "CanDelete"

    Public Const RowDesc As String = "RowDesc"

    'System Variables in All Tables
    Public Const InsertedBy As String = "InsertedBy"
    ''' <summary>
    ''' Insert_ fills these from the current date and time. UniqueIdentifierValue is passed straight
    ''' through from the caller.
    ''' </summary>
    Public Const FDateInsert As String = "FDateInsert"
    Public Const FTimeInsert As String = "FTimeInsert"
    Public Const UniqueIdentifierValue As String = "UniqueIdentifierValue"
#End Region

#Region "--- Connection & Transaction Properties: ---"
    ''' <summary>
    ''' These fields are assigned only by the first constructor or by the properties. The insert,
    ''' update and delete methods attach them to each command, so after the parameterless
    ''' constructor they must be set before any write is called.
    ''' </summary>
    Private Transaction_ As System.Data.SqlClient.SqlTransaction
    Private Connection_ As System.Data.SqlClient.SqlConnection
    Public Property Transaction() As System.Data.SqlClient.SqlTransaction
        Set(ByVal Value As System.Data.SqlClient.SqlTransaction)
            Transaction_ = Value
        End Set
        Get
            Return Transaction_
        End Get
    End Property
    Public Property Connection() As System.Data.SqlClient.SqlConnection
        Set(ByVal Value As System.Data.SqlClient.SqlConnection)
            Connection_ = Value
        End Set
        Get
            Return Connection_
        End Get
    End Property

#End Region

#Region "--- Constructors: ---"
    ''' <summary>
    ''' Both constructors build dt's empty column layout, so dt is ready for Add_dt right after
    ''' construction.
    ''' </summary>
    Public Sub New(ByVal _Transaction As System.Data.SqlClient.SqlTransaction, ByVal _Connection As System.Data.SqlClient.SqlConnection)
        Transaction_ = _Transaction
        Connection_ = _Connection

        Create_dt_Structure()
    End Sub
    ''' <summary>
    ''' Leaves Connection and Transaction unset. Only the dt methods and the select methods, which
    ''' open their own connection, work without setting them first.
    ''' </summary>
    Public Sub New()
        Create_dt_Structure()
    End Sub
#End Region

#Region "--- Insert Method(s): ---"

    'Insert & ReturnBooleanValue  <<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<
    'Inputs : All Fields Except:
    'IDENTITY(RowID), Read-Only[(GN_Company_ID)],     
    '[(InsertedBy) & (UpdatedBy) & (FDateInsert) & (FDateUpdate) & (FTimeInsert) & (FTimeUpdate)] and ad...
    'If some parameters are entered with Zero or Minus-Value for first time, Enter -1 instead.
    Public Function Insert_(ByVal AC_AccountTree_ID_ As Long, _
                                ByVal AC_AccountFloat_ID_ As Object, _
                                ByVal AC_ExpenseCenter_ID_ As Object, _
                                ByVal AC_Project_ID_ As Object, _
                                ByVal GN_Fix_Systems_ID_ As ERP_Common.Enums.GN_Fix_Systems, _
                                ByVal BedTot_ As Decimal, _
                                ByVal BesTot_ As Decimal, _
                                ByVal SortInDocH_ As Long, _
                                ByVal AC_Fix_AutoDoc_ID_ As Object, _
                                ByVal AutoDocID_ As Object, _
                                ByVal AutoDoc_Recognition_ As Object, _
                                ByVal CanEdit_AC_AccountTree_ID_ As Boolean, _
                                ByVal CanEdit_Tot_ As Boolean, _
                                ByVal CanEdit_SortInDocH_ As Boolean, _
                                ByVal CanDelete_ As Boolean, _
                                ByVal RowDesc_ As String, _
                                ByVal UniqueIdentifierValue_ As String) As Boolean
        ' ReturnValue stays False unless the insert affects at least one row. A SqlException is
        ' reported through Msg.ErrSql and also yields False; any other exception is not caught
        ' here.
        Dim ReturnValue As Boolean = False
        ' A command object exists from the start so the Finally block can dispose it even when the
        ' builder call fails. The builder's result replaces it.
        Dim cmd As New SqlCommand
        Try
            'Build Tot_ Value:
            Dim Tot_ As Decimal
            Dim MinValue_ As Decimal

            ' Callers pass -1 for an optional reference. It is turned into DBNull so the column is
            ' stored as NULL; any other value is written as given.
            If AC_AccountFloat_ID_ = -1 Then : AC_AccountFloat_ID_ = DBNull.Value : End If
            If AC_ExpenseCenter_ID_ = -1 Then : AC_ExpenseCenter_ID_ = DBNull.Value : End If
            If AC_Project_ID_ = -1 Then : AC_Project_ID_ = DBNull.Value : End If

            If AC_Fix_AutoDoc_ID_ = -1 Then : AC_Fix_AutoDoc_ID_ = DBNull.Value : End If
            If AutoDocID_ = -1 Then : AutoDocID_ = DBNull.Value : End If
            If AutoDoc_Recognition_ = -1 Then : AutoDoc_Recognition_ = DBNull.Value : End If

            ' Picks the larger side as Tot. With BedTot 0 and BesTot 250, MinValue_ becomes 250
            ' and Tot is 250; with both sides at 100, Tot is 100.
            MinValue_ = BedTot_
            If BesTot_ > MinValue_ Then
                MinValue_ = BesTot_
            End If
            Tot_ = MinValue_

            ' Company, financial year, user and insert date and time come from the current session
            ' in PublicVariables and the common helpers, not from parameters. The row is therefore
            ' stamped with whatever session is active when Insert_ runs.
            Dim GN_Company_ID_ As Integer = PublicVariables.CurrentCompanyInfo_.RowID
            Dim AC_FinancialYear_ID_ As Integer = PublicVariables.CurrentFinancialYearInfo_.RowID
            Dim InsertedBy_ As Integer = PublicVariables.CurrentUserInfo_.RowID
            Dim FDateInsert_ As String = FarsiDate.strFarsiDate
            Dim FTimeInsert_ As String = Common.MyFormatTime()
            ''''''''''''''''''''''''''''''''''''''''''''''''
            Dim ReadOnlyFieldNames() As Object = {GN_Company_ID, AC_FinancialYear_ID, _
                                                     AC_AccountTree_ID, _
                                                     AC_AccountFloat_ID, AC_ExpenseCenter_ID, AC_Project_ID, _
                                                     GN_Fix_Systems_ID, BedTot, BesTot, Tot, _
                                                     SortInDocH, _
                                                        AC_Fix_AutoDoc_ID, AutoDocID, _
                                                        AutoDoc_Recognition, _
                                                       CanEdit_AC_AccountTree_ID, CanEdit_Tot, CanEdit_SortInDocH, CanDelete, _
                                                       RowDesc, InsertedBy, FDateInsert, FTimeInsert, UniqueIdentifierValue}

            Dim FieldsValues() As Object = {GN_Company_ID_, AC_FinancialYear_ID_, _
                                                AC_AccountTree_ID_, _
                                                AC_AccountFloat_ID_, AC_ExpenseCenter_ID_, AC_Project_ID_, _
                                                GN_Fix_Systems_ID_, BedTot_, BesTot_, Tot_, _
                                                SortInDocH_, _
                                                AC_Fix_AutoDoc_ID_, AutoDocID_, _
                                                AutoDoc_Recognition_, _
                                                CanEdit_AC_AccountTree_ID_, CanEdit_Tot_, CanEdit_SortInDocH_, CanDelete_, _
                                                RowDesc_, InsertedBy_, FDateInsert_, FTimeInsert_, UniqueIdentifierValue_}
            cmd = WelmeviaSQL.SQL_Builder.Build_Insert_Command(TableName_, ReadOnlyFieldNames, FieldsValues)
            ' The insert runs on the caller's connection and transaction, so the row only becomes
            ' permanent when the caller commits.
            cmd.Connection = Connection_
            cmd.Transaction = Transaction_
            If cmd.ExecuteNonQuery > 0 Then : ReturnValue = True : End If
        Catch SqlExp As SqlClient.SqlException
            Msg.ErrSql(Msg.GetFarsiException(SqlExp))
        Finally
            cmd.Dispose()
        End Try
        Return ReturnValue
    End Function

#End Region

#Region "--- Update Method(s): ---"
    'BasedOn (RowID)
    'Update & ReturnBooleanValue  <<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<
    'Inputs : All Fields Except:
    'Read-Only[(GN_Company_ID)] & (RowID),
    ' [(InsertedBy) & (UpdatedBy) & (FDateInsert) & (FDateUpdate) & (FTimeInsert) & (FTimeUpdate)] and ad...
    'If some parameters are entered with Zero Value for first time, Enter -1 instead.
    Public Function Update_(ByVal RowID_ As Long, _
                                        ByVal AC_AccountTree_ID_ As Long, _
                                        ByVal AC_AccountFloat_ID_ As Object, _
                                        ByVal AC_ExpenseCenter_ID_ As Object, _
                                        ByVal AC_Project_ID_ As Object, _
                                        ByVal BedTot_ As Decimal, _
                                        ByVal BesTot_ As Decimal, _
                                        ByVal RowDesc_ As String) As Boolean
        ' Unlike Insert_, this rewrites only the account references, the two sides, Tot and
        ' RowDesc. Company, year, system, sort order, auto-document keys and flags keep their
        ' stored values.
        Dim ReturnValue As Boolean = False
        Dim cmd As New SqlCommand
        Try
            ' Uses the same -1 to NULL convention as Insert_.
            If AC_AccountFloat_ID_ = -1 Then : AC_AccountFloat_ID_ = DBNull.Value : End If
            If AC_ExpenseCenter_ID_ = -1 Then : AC_ExpenseCenter_ID_ = DBNull.Value : End If
            If AC_Project_ID_ = -1 Then : AC_Project_ID_ = DBNull.Value : End If

            ' Tot is recomputed from the new sides so it stays in step with the edited amounts;
            ' for example, BedTot 40 and BesTot 0 give 40.
            Dim MinValue_ As Decimal = BedTot_
            If BesTot_ > MinValue_ Then
                MinValue_ = BesTot_
            End If

            Dim FieldNames() As Object = {AC_AccountTree_ID, AC_AccountFloat_ID, AC_ExpenseCenter_ID, AC_Project_ID, _
                                                      BedTot, BesTot, Tot, RowDesc}
            Dim FieldsValues() As Object = {AC_AccountTree_ID_, AC_AccountFloat_ID_, AC_ExpenseCenter_ID_, AC_Project_ID_, _
                                                      BedTot_, BesTot_, MinValue_, RowDesc_}
            ' The filter text names @RowID, which is bound below after the builder returns the
            ' command.
            cmd = WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, FieldNames, FieldsValues, "(RowID = @RowID)")
            cmd.Connection = Connection_
            cmd.Transaction = Transaction_
            cmd.Parameters.AddWithValue("@RowID", RowID_)
            ' The result is True only when a row with that RowID exists and was updated. An
            ' unknown RowID gives False without any message.
            If cmd.ExecuteNonQuery > 0 Then : ReturnValue = True : End If
        Catch SqlExp As SqlClient.SqlException
            Msg.ErrSql(Msg.GetFarsiException(SqlExp))
        Finally
            cmd.Dispose()
        End Try
        Return ReturnValue
    End Function

    'BasedOn (RowID)
    'Update & ReturnBooleanValue  <<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<
    'Inputs : All Fields Except:
    'Read-Only[(GN_Company_ID)] & (RowID),
    ' [(InsertedBy) & (UpdatedBy) & (FDateInsert) & (FDateUpdate) & (FTimeInsert) & (FTimeUpdate)] and ad...
    'If some parameters are entered with Zero Value for first time, Enter -1 instead.
    Public Function Update_2(ByVal RowID_ As Long, _
                                        ByVal AC_AccountTree_ID_ As Long, _
                                        ByVal AC_AccountFloat_ID_ As Object, _
                                        ByVal BedTot_ As Decimal, _
                                        ByVal BesTot_ As Decimal, _
                                        ByVal RowDesc_ As String) As Boolean
        ' Narrower variant of Update_. AC_ExpenseCenter_ID and AC_Project_ID are not in the field
        ' list, so their stored values are left untouched.
        Dim ReturnValue As Boolean = False
        Dim cmd As New SqlCommand
        Try
            If AC_AccountFloat_ID_ = -1 Then : AC_AccountFloat_ID_ = DBNull.Value : End If

            Dim MinValue_ As Decimal = BedTot_
            If BesTot_ > MinValue_ Then
                MinValue_ = BesTot_
            End If

            Dim FieldNames() As Object = {AC_AccountTree_ID, AC_AccountFloat_ID, _
                                                      BedTot, BesTot, Tot, RowDesc}
            Dim FieldsValues() As Object = {AC_AccountTree_ID_, AC_AccountFloat_ID_, _
                                                      BedTot_, BesTot_, MinValue_, RowDesc_}
            cmd = WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, FieldNames, FieldsValues, "(RowID = @RowID)")
            cmd.Connection = Connection_
            cmd.Transaction = Transaction_
            cmd.Parameters.AddWithValue("@RowID", RowID_)
            If cmd.ExecuteNonQuery > 0 Then : ReturnValue = True : End If
        Catch SqlExp As SqlClient.SqlException
            Msg.ErrSql(Msg.GetFarsiException(SqlExp))
        Finally
            cmd.Dispose()
        End Try
        Return ReturnValue
    End Function

#End Region

#Region "--- Delete Method(s): ---"

    ''' <summary>
    ''' Removes one article by RowID on the caller's connection and transaction. Returns False when
    ''' no row matched or when a SqlException was reported.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Long) As Boolean
        Dim ReturnValue As Boolean = False
        Dim cmd As New SqlCommand
        Try

            Dim FieldNames() As Object = {RowID}
            Dim FieldsValues() As Object = {RowID_}
            cmd = WelmeviaSQL.SQL_Builder.Build_Delete_Command(TableName_, FieldNames, FieldsValues)
            cmd.Connection = Connection_
            cmd.Transaction = Transaction_
            If cmd.ExecuteNonQuery > 0 Then : ReturnValue = True : End If
        Catch SqlExp As SqlClient.SqlException
            Msg.ErrSql(Msg.GetFarsiException(SqlExp))
        Finally
            cmd.Dispose()
        End Try
        Return ReturnValue
    End Function

    ''' <summary>
    ''' Removes every article of one automatic document in a single statement, matching on both
    ''' AC_Fix_AutoDoc_ID and AutoDocID.
    ''' </summary>
    Public Function Delete_2(ByVal AC_Fix_AutoDoc_ID_ As Enums.AC_Fix_AutoDoc, _
                                    ByVal AutoDocID_ As Long) As Boolean
        Dim ReturnValue As Boolean = False
        Dim cmd As New SqlCommand
        Try
            Dim strQuery As String = ""
            strQuery &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine & vbNewLine
            strQuery &= "DELETE FROM dbo.AC_DocDForAutoDoc" & vbNewLine
            strQuery &= "WHERE (AC_Fix_AutoDoc_ID = @AC_Fix_AutoDoc_ID)" & vbNewLine
            strQuery &= "AND (AutoDocID = @AutoDocID)" & vbNewLine
            strQuery &= "" & vbNewLine

            cmd.Connection = Connection_
            cmd.Transaction = Transaction_
            cmd.CommandType = System.Data.CommandType.Text
            cmd.CommandText = strQuery

            With cmd
                .Parameters.AddWithValue("@AC_Fix_AutoDoc_ID", AC_Fix_AutoDoc_ID_)
                .Parameters.AddWithValue("@AutoDocID", AutoDocID_)
            End With
            ' The affected row count is ignored, so the method returns True even when no rows
            ' matched.
            cmd.ExecuteNonQuery()
            ReturnValue = True
        Catch SqlExp As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = SqlExp.Message
                .ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
                .ErrRutine = ClassFullName_ & "Delete_2"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Delete_2"
            End With
        Finally
            cmd.Dispose()
        End Try
        Return ReturnValue
    End Function

#End Region

#Region "--- Select Method(s): ---"
    'SelectAll & ReturnDataTable BasedOn(RowID)      <<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<
    Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable
        ' Reads through its own connection rather than the stored Connection and Transaction, so
        ' the query runs outside the caller's transaction.
        Dim ds As New DataSet
        Dim da As New SqlClient.SqlDataAdapter
        Dim cn As New SqlConnection(PublicVariables.CnString)
        Dim cmd As New SqlCommand
        Try
            cn.Open()
            cmd = WelmeviaSQL.SQL_Builder.Build_SelectAll_Command(TableName_, "(RowID = @RowID)")
            cmd.Connection = cn
            cmd.Parameters.AddWithValue("@RowID", RowID_)
            da.SelectCommand = cmd
            da.Fill(ds)
        Catch SqlExp As SqlClient.SqlException
            Msg.ErrSql(Msg.GetFarsiException(SqlExp))
        Finally
            cmd.Dispose()
            da.Dispose()
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try
        ' If the fill reported a SqlException, no table was created. An empty DataTable is
        ' returned instead of failing on Tables(0).
        If ds.Tables.Count = 0 Then Return New DataTable
        Return ds.Tables(0)
    End Function

    ''' <summary>
    ''' Looks up the RowID of one article identified by the auto-document pair plus
    ''' AutoDoc_Recognition. The value -1 is both the starting result and the fallback passed to
    ''' GetNumericValue.
    ''' </summary>
    Public Function Get_RowID(ByVal AC_Fix_AutoDoc_ID_ As Enums.AC_Fix_AutoDoc, _
                                    ByVal AutoDocID_ As Long, _
                                    ByVal AutoDoc_Recognition_ As Long) As Long
        Dim ReturnValue As Long = -1
        Dim cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim cmd As New SqlClient.SqlCommand

        Try
            Dim strQuery As String = ""
            ' READ UNCOMMITTED on this separate connection lets the query see rows another
            ' connection has written but not yet committed, such as rows inside the transaction
            ' held in Transaction.
            strQuery &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            ' ISNULL covers only a matching row whose RowID is NULL. When no row matches,
            ' ExecuteScalar returns Nothing and the -1 fallback applies. If several rows match,
            ' ExecuteScalar takes the first one returned.
            strQuery &= "SELECT ISNULL(A.RowID,-1) " & vbNewLine
            strQuery &= "FROM AC_DocDForAutoDoc A" & vbNewLine
            strQuery &= "WHERE (A.AC_Fix_AutoDoc_ID = @AC_Fix_AutoDoc_ID)" & vbNewLine
            strQuery &= "AND (A.AutoDocID = @AutoDocID)" & vbNewLine
            strQuery &= "AND (A.AutoDoc_Recognition = @AutoDoc_Recognition)" & vbNewLine
            strQuery &= "" & vbNewLine

            cn.Open()
            cmd.Connection = cn
            cmd.CommandType = CommandType.Text
            cmd.CommandText = strQuery
            With cmd
                .Parameters.AddWithValue("@AC_Fix_AutoDoc_ID", AC_Fix_AutoDoc_ID_)
                .Parameters.AddWithValue("@AutoDocID", AutoDocID_)
                .Parameters.AddWithValue("@AutoDoc_Recognition", AutoDoc_Recognition_)
            End With
            ReturnValue = Validating.GetNumericValue(cmd.ExecuteScalar, -1)

        Catch SqlExp As SqlClient.SqlException
            Msg.ErrSql(Msg.GetFarsiException(SqlExp))
        Finally
            cmd = Nothing
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try
        Return ReturnValue
    End Function

    ''' <summary>
    ''' Returns the articles of one automatic document, sorted by SortInDocH. Each row is joined
    ''' with the codes and names of its financial year, account, float, expense center and project.
    ''' </summary>
    Public Function Select_AutoDoc_Articles(ByVal AC_Fix_AutoDoc_ID_ As Enums.AC_Fix_AutoDoc, _
                                        ByVal AutoDocID_ As Long, _
                                        ByVal Where_ As String) As DataTable
        Dim ds As New DataSet
        Dim da As New SqlDataAdapter
        Dim cn As New SqlConnection(PublicVariables.CnString)
        Dim cmd As New SqlCommand

        Try
            Dim strQuery As String = ""
            ' The LEFT JOINs keep an article even when a referenced id is NULL or has no matching
            ' row. In that case the related _C and _N columns come back NULL.
            strQuery &= "SELECT A.*" & vbNewLine
            strQuery &= ",FY.RowName AS AC_FinancialYear_ID_N" & vbNewLine
            strQuery &= ",AT.FullRowCode AS AC_AccountTree_ID_C" & vbNewLine
            strQuery &= ",AT.FullRowName AS AC_AccountTree_ID_N" & vbNewLine
            strQuery &= ",AF.RowCode AS AC_AccountFloat_ID_C" & vbNewLine
            strQuery &= ",AF.RowName AS AC_AccountFloat_ID_N" & vbNewLine
            strQuery &= ",EC.FullRowCode AS AC_ExpenseCenter_ID_C" & vbNewLine
            strQuery &= ",EC.FullRowName AS AC_ExpenseCenter_ID_N" & vbNewLine
            strQuery &= ",P.FullRowCode AS AC_Project_ID_C" & vbNewLine
            strQuery &= ",P.FullRowName AS AC_Project_ID_N" & vbNewLine
            strQuery &= "FROM AC_DocDForAutoDoc A" & vbNewLine
            strQuery &= "LEFT JOIN AC_FinancialYear FY ON A.AC_FinancialYear_ID = FY.RowID" & vbNewLine
            strQuery &= "LEFT JOIN AC_AccountTree AT ON A.AC_AccountTree_ID = AT.RowID" & vbNewLine
            strQuery &= "LEFT JOIN AC_AccountFloat AF ON A.AC_AccountFloat_ID = AF.RowID" & vbNewLine
            strQuery &= "LEFT JOIN AC_ExpenseCenter EC ON A.AC_ExpenseCenter_ID = EC.RowID" & vbNewLine
            strQuery &= "LEFT JOIN AC_Project P ON A.AC_Project_ID = P.RowID" & vbNewLine
            strQuery &= "WHERE (A.AC_Fix_AutoDoc_ID = @AC_Fix_AutoDoc_ID)" & vbNewLine
            strQuery &= "AND (A.AutoDocID = @AutoDocID)" & vbNewLine
            strQuery &= "" & vbNewLine
            strQuery &= "" & vbNewLine

            ' The inner query is wrapped as the derived table Q so Where_ can filter on joined
            ' alias columns such as AC_AccountTree_ID_C. Those names are not visible in the inner
            ' WHERE.
            Dim NewQuery As String
            NewQuery = " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            NewQuery &= "SELECT * FROM " & vbNewLine
            NewQuery &= "(" & strQuery & ")Q" & vbNewLine
            ' WHERE (1=1) lets Where_ be appended as is. Where_ must therefore be empty or begin
            ' with AND, for example "AND BedTot > 0".
            NewQuery &= "WHERE (1=1) " & vbNewLine
            NewQuery &= Where_ & vbNewLine
            NewQuery &= "ORDER BY SortInDocH ASC" & vbNewLine
            NewQuery &= "" & vbNewLine

            cn.Open()
            cmd.Connection = cn
            cmd.CommandType = CommandType.Text
            cmd.CommandText = NewQuery

            With cmd
                .Parameters.AddWithValue("@AC_Fix_AutoDoc_ID", AC_Fix_AutoDoc_ID_)
                .Parameters.AddWithValue("@AutoDocID", AutoDocID_)
            End With

            da.SelectCommand = cmd

            da.Fill(ds)

        Catch SqlExp As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = SqlExp.Message
                .ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_AutoDoc_Articles"
            End With
            Throw
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_AutoDoc_Articles"
            End With
            Throw
        Finally
            cmd.Dispose()
            da.Dispose()
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try
        Return ds.Tables(0)
    End Function

#End Region

#Region "--- DataTable DT Methods: ---"
    ''' <summary>
    ''' In-memory staging table of articles. Its RowID and SortInDocH values are generated locally
    ''' as max+1 and are not database identities.
    ''' </summary>
    Private dt_ As DataTable
    Public Property dt() As DataTable
        Set(ByVal Value As DataTable)
            dt_ = Value
        End Set
        Get
            Return dt_
        End Get
    End Property

    ''' <summary>
    ''' The layout mirrors the table's columns plus three display columns: the account's full code
    ''' and name, and the float's name. Add_dt and Edit_dt fill the display columns.
    ''' </summary>
    Private Sub Create_dt_Structure()
        Try
            dt_ = New DataTable

            With dt_
                .Columns.Add(RowID, Type.GetType("System.Int64"))
                .Columns.Add(SortInDocH, Type.GetType("System.Int64"))
                .Columns.Add(AC_AccountTree_ID, Type.GetType("System.Int64"))
                .Columns.Add(AC_AccountFloat_ID, Type.GetType("System.Int64"))
                .Columns.Add(AC_ExpenseCenter_ID, Type.GetType("System.Int64"))
                .Columns.Add(AC_Project_ID, Type.GetType("System.Int64"))
                .Columns.Add(GN_Fix_Systems_ID, Type.GetType("System.Int64"))
                .Columns.Add(BedTot, Type.GetType("System.Decimal"))
                .Columns.Add(BesTot, Type.GetType("System.Decimal"))
                .Columns.Add(AC_Fix_AutoDoc_ID, Type.GetType("System.Int64"))
                .Columns.Add(AutoDoc_Recognition, Type.GetType("System.Int64"))
                .Columns.Add(AutoDocID, Type.GetType("System.Int64"))
                .Columns.Add(RowDesc, Type.GetType("System.String"))

                .Columns.Add("AC_AccountTree_ID_C", Type.GetType("System.String"))
                .Columns.Add("AC_AccountTree_ID_N", Type.GetType("System.String"))
                .Columns.Add("AC_AccountFloat_ID_N", Type.GetType("System.String"))

                .Columns.Add(CanEdit_AC_AccountTree_ID, Type.GetType("System.Boolean"))
                .Columns.Add(CanEdit_Tot, Type.GetType("System.Boolean"))
                .Columns.Add(CanEdit_SortInDocH, Type.GetType("System.Boolean"))
                .Columns.Add(CanDelete, Type.GetType("System.Boolean"))
            End With
        Catch ex As Exception
            Msg.Err(ex.Message, "خطا")
        End Try
    End Sub

    ''' <summary>
    ''' Appends one article to dt. No -1 to NULL mapping happens here, so the ids are stored as
    ''' given; only Insert_ performs that mapping.
    ''' </summary>
    Public Function Add_dt(ByVal AC_AccountTree_ID_ As Long, _
                            ByVal AC_AccountFloat_ID_ As Long, _
                            ByVal AC_ExpenseCenter_ID_ As Long, _
                            ByVal AC_Project_ID_ As Long, _
                            ByVal GN_Fix_Systems_ID_ As Enums.GN_Fix_Systems, _
                            ByVal BedTot_ As Decimal, _
                            ByVal BesTot_ As Decimal, _
                            ByVal AC_Fix_AutoDoc_ID_ As Enums.AC_Fix_AutoDoc, _
                            ByVal AutoDocID_ As Long, _
                            ByVal AutoDoc_Recognition_ As Long, _
                            ByVal RowDesc_ As String, _
                            ByVal CanEdit_AC_AccountTree_ID_ As Boolean, _
                            ByVal CanEdit_Tot_ As Boolean, _
                            ByVal CanEdit_SortInDocH_ As Boolean, _
                            ByVal CanDelete_ As Boolean) As Boolean
        Dim ReturnValue As Boolean = False
        Try
            Dim AC_AccountTree_ As New AC_AccountTree
            Dim AC_AccountFloat_ As New AC_AccountFloat

            Dim NewRow As DataRow = dt_.NewRow
            ' With existing RowIDs 1, 2 and 5, the new row gets 6; on an empty table it gets 1.
            ' SortInDocH likewise continues after the highest current value.
            NewRow(RowID) = Get_dt_New_RowID()
            NewRow(SortInDocH) = Get_dt_New_SortInDocH()
            NewRow(AC_AccountTree_ID) = AC_AccountTree_ID_
            NewRow(AC_AccountFloat_ID) = AC_AccountFloat_ID_
            NewRow(AC_ExpenseCenter_ID) = AC_ExpenseCenter_ID_
            NewRow(AC_Project_ID) = AC_Project_ID_
            NewRow(GN_Fix_Systems_ID) = GN_Fix_Systems_ID_
            NewRow(BedTot) = BedTot_
            NewRow(BesTot) = BesTot_
            NewRow(AC_Fix_AutoDoc_ID) = AC_Fix_AutoDoc_ID_
            NewRow(AutoDoc_Recognition) = AutoDoc_Recognition_
            NewRow(AutoDocID) = AutoDocID_
            NewRow(RowDesc) = RowDesc_

            ' Display text is fetched from AC_AccountTree and AC_AccountFloat for each added row,
            ' so every Add_dt call makes three lookups through those classes.
            NewRow("AC_AccountTree_ID_C") = AC_AccountTree_.Get_FullRowCode(AC_AccountTree_ID_)
            NewRow("AC_AccountTree_ID_N") = AC_AccountTree_.Get_FullRowName(AC_AccountTree_ID_)
            NewRow("AC_AccountFloat_ID_N") = AC_AccountFloat_.Get_RowName(AC_AccountFloat_ID_)

            NewRow(CanEdit_AC_AccountTree_ID) = CanEdit_AC_AccountTree_ID_
            NewRow(CanEdit_Tot) = CanEdit_Tot_
            NewRow(CanEdit_SortInDocH) = CanEdit_SortInDocH_
            NewRow(CanDelete) = CanDelete_

            dt_.Rows.Add(NewRow)
            ' Calling AcceptChanges after each add leaves every row Unchanged. As a result dt
            ' never reports Added, Modified or Deleted rows, and callers cannot use RowState to
            ' tell which rows are new.
            dt_.AcceptChanges()

            ReturnValue = True
        Catch ex As Exception
            Msg.Err(ex.Message, "خطا")
        End Try
        Return ReturnValue
    End Function

    ''' <summary>
    ''' Replaces the account references, sides and description of one staged row and refreshes its
    ''' display columns. Sort order, auto-document keys and flags are kept.
    ''' </summary>
    Public Function Edit_dt(ByVal RowID_ As Long, _
                                    ByVal AC_AccountTree_ID_ As Long, _
                                    ByVal AC_AccountFloat_ID_ As Long, _
                                    ByVal AC_ExpenseCenter_ID_ As Long, _
                                    ByVal AC_Project_ID_ As Long, _
                                    ByVal BedTot_ As Decimal, _
                                    ByVal BesTot_ As Decimal, _
                                    ByVal RowDesc_ As String) As Boolean
        Dim ReturnValue As Boolean = False
        Try
            Dim AC_AccountTree_ As New AC_AccountTree
            Dim AC_AccountFloat_ As New AC_AccountFloat
            ' Select(...)(0) throws when no row has that RowID. The catch shows the message and
            ' the method returns False.
            Dim EditRow As DataRow = dt_.Select("RowID = " & RowID_ & "")(0)

            EditRow(AC_AccountTree_ID) = AC_AccountTree_ID_
            EditRow(AC_AccountFloat_ID) = AC_AccountFloat_ID_
            EditRow(AC_ExpenseCenter_ID) = AC_ExpenseCenter_ID_
            EditRow(AC_Project_ID) = AC_Project_ID_

            EditRow(BedTot) = BedTot_
            EditRow(BesTot) = BesTot_
            EditRow(RowDesc) = RowDesc_

            EditRow("AC_AccountTree_ID_C") = AC_AccountTree_.Get_FullRowCode(AC_AccountTree_ID_)
            EditRow("AC_AccountTree_ID_N") = AC_AccountTree_.Get_FullRowName(AC_AccountTree_ID_)
            EditRow("AC_AccountFloat_ID_N") = AC_AccountFloat_.Get_RowName(AC_AccountFloat_ID_)

            dt_.AcceptChanges()

            ReturnValue = True
        Catch ex As Exception
            Msg.Err(ex.Message, "خطا")
        End Try
        Return ReturnValue
    End Function

    ''' <summary>
    ''' Changes only the position of one staged row. Other rows keep their SortInDocH, so nothing
    ''' here prevents two rows from sharing a position.
    ''' </summary>
    Public Function Edit_dt_SortInDocH(ByVal RowID_ As Long, _
                                    ByVal SortInDocH_ As Long) As Boolean
        Dim ReturnValue As Boolean = False
        Try
            With dt_.Select("RowID = " & RowID_ & "")(0)
                .Item(SortInDocH) = SortInDocH_
            End With
            dt_.AcceptChanges()

            ReturnValue = True
        Catch ex As Exception
            Msg.Err(ex.Message, "خطا")
        End Try
        Return ReturnValue
    End Function

    Public Function Remove_dt(ByVal RowID_ As Long) As Boolean
        Dim ReturnValue As Boolean = False
        Try
            ' Delete followed by AcceptChanges removes the row from dt outright. Because new ids
            ' are max+1, removing the highest id frees it for reuse: after removing 3 from 1, 2,
            ' 3, the next Add_dt gives 3 again.
            dt_.Select("RowID = " & RowID_ & "")(0).Delete()
            dt_.AcceptChanges()

            ReturnValue = True
        Catch ex As Exception
            Msg.Err(ex.Message, "خطا")
        End Try
        Return ReturnValue
    End Function

    ''' <summary>
    ''' Several rows can share one AutoDoc_Recognition. The highest RowID among them is returned, or
    ''' -1 when no row carries that value.
    ''' </summary>
    Public Function Get_dt_RowID_By_AutoDoc_Recognition(ByVal AutoDoc_Recognition_ As Long) As Long
        Dim ReturnValue As Long = -1
        Try
            ReturnValue = Validating.GetNumericValue(dt.Compute("MAX(RowID)", "AutoDoc_Recognition = " & AutoDoc_Recognition_ & ""), -1)
        Catch ex As Exception
            Msg.Err(ex.Message, "خطا")
        End Try
        Return ReturnValue
    End Function

    Private Function Get_dt_New_RowID() As Long
        Dim ReturnValue As Long = -1
        Try
            ' An empty table has no maximum. With 0 given as the fallback, numbering starts at 0 +
            ' 1 = 1.
            ReturnValue = Validating.GetNumericValue(dt.Compute("MAX(RowID)", ""), 0) + 1
        Catch ex As Exception
            Msg.Err(ex.Message, "خطا")
        End Try
        Return ReturnValue
    End Function

    Private Function Get_dt_New_SortInDocH() As Long
        Dim ReturnValue As Long = -1
        Try
            ReturnValue = Validating.GetNumericValue(dt.Compute("MAX(SortInDocH)", ""), 0) + 1
        Catch ex As Exception
            Msg.Err(ex.Message, "خطا")
        End Try
        Return ReturnValue
    End Function

    ''' <summary>
    ''' Lets callers obtain the next AutoDoc_Recognition to tag a new group of rows before calling
    ''' Add_dt. For example, a highest value of 4 gives 5.
    ''' </summary>
    Public Function Get_dt_New_AutoDoc_Recognition() As Long
        Dim ReturnValue As Long = -1
        Try
            ReturnValue = Validating.GetNumericValue(dt.Compute("MAX(AutoDoc_Recognition)", ""), 0) + 1
        Catch ex As Exception
            Msg.Err(ex.Message, "خطا")
        End Try
        Return ReturnValue
    End Function

    ''' <summary>
    ''' Compares the total of BedTot with the total of BesTot across all staged rows. Rows 100/0 and
    ''' 0/100 sum to 100 and 100 and are balanced, while 100/0 and 0/90 are not. When both sums fall
    ''' back to 0, as with an empty table, the result is True.
    ''' </summary>
    Public Function Is_dt_Balanced() As Boolean
        Dim ReturnValue As Boolean = False
        Try
            Dim SumBed As Decimal = Validating.GetNumericValue(dt.Compute("SUM(BedTot)", ""), 0)
            Dim SumBes As Decimal = Validating.GetNumericValue(dt.Compute("SUM(BesTot)", ""), 0)
            If SumBed = SumBes Then
                ReturnValue = True
            End If
        Catch ex As Exception
            Msg.Err(ex.Message, "خطا")
        End Try
        Return ReturnValue
    End Function

#End Region

End Class

End Namespace
