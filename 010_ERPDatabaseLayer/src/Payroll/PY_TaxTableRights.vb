Imports ERP_Common
Imports ERP_Common.PublicVariables
Imports System.Data.SqlClient
Imports WelmeviaLibrary.WelmeviaSQL
Imports WelmeviaLibrary.WelmeviaValidation
Imports WelmeviaLibrary.Common
Namespace Payroll
''' <summary>
''' Data-access class for the PY_TaxTableRights table, which holds tax brackets as salary ranges
''' with a percentage rate. Insert_, Update_ and Delete_ run on the caller's Connection and
''' Transaction. The read methods each open and close their own connection from
''' PublicVariables.CnString, so they never see the caller's uncommitted changes through that
''' transaction.
''' </summary>
Public Class PY_TaxTableRights
    ''' <summary>
    ''' Prefix joined with the method name to fill Err_.ErrRutine, so a logged error names the
    ''' routine that raised it.
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Payroll.PY_TaxTableRights."
    ''' <summary>
    ''' Table and column name constants used to build every SQL statement and parameter name below;
    ''' changing one changes the generated SQL.
    ''' </summary>
    Public Const TableName_ As String = "PY_TaxTableRights"
    Public Const RowID As String = "RowID"
    Public Const GN_Company_ID As String = "GN_Company_ID"
    Public Const FromMonthlySalary As String = "FromMonthlySalary"
    Public Const ToMonthlySalary As String = "ToMonthlySalary"
    Public Const TaxRateInPercent As String = "TaxRateInPercent"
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
    ''' Shared by Insert_, Update_ and Delete_, which attach it to their commands. The read methods
    ''' ignore both this field and Connection_.
    ''' </summary>
    Private Transaction_ As SqlTransaction
    Private Connection_ As SqlConnection
    Public Property Transaction() As SqlTransaction
        Get
            Return Transaction_
        End Get
        Set(ByVal Value As SqlTransaction)
            Transaction_ = Value
        End Set
    End Property

    Public Property Connection() As SqlConnection
        Get
            Return Connection_
        End Get
        Set(ByVal Value As SqlConnection)
            Connection_ = Value
        End Set
    End Property
    ''' <summary>
    ''' Use this constructor, or set both properties, before calling a write method. Those methods
    ''' assign Connection_ and Transaction_ to their commands without opening or checking them.
    ''' </summary>
    Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub
    ''' <summary>
    ''' Leaves Connection_ and Transaction_ as Nothing. Only the read and Can* methods work on an
    ''' instance built this way until the properties are set.
    ''' </summary>
    Public Sub New()
    End Sub
    ''' <summary>
    ''' Returns True only when ExecuteNonQuery finishes without an exception. Any error is written
    ''' to Err_ and swallowed, so callers must test the result rather than rely on a catch. IsActive
    ''' is not supplied here; Update_ is the only method in this class that writes it.
    ''' </summary>
    Public Function Insert_(ByVal FromMonthlySalary_ As Decimal, ByVal ToMonthlySalary_ As Decimal, ByVal TaxRateInPercent_ As Decimal, ByVal RowDesc_ As String, ByVal UniqueIdentifierValue_ As String) As Boolean
        Insert_ = False
        Dim icmd As New SqlCommand
        Dim CurrentUserID_ As Integer
        Dim CompanyID_ As Integer
        Dim FDateInsert_ As String
        Dim FTimeInsert_ As String
        Try
            ' The company and the inserting user come from global session state, not from
            ' parameters. A bracket is therefore always stored under the current company.
            CompanyID_ = PublicVariables.CurrentCompanyInfo_.RowID
            CurrentUserID_ = PublicVariables.CurrentUserInfo_.RowID
            FDateInsert_ = WelmeviaLibrary.FarsiDate.strFarsiDate
            FTimeInsert_ = Common.MyFormatTime
            ' FieldList_ and FieldValue_ are parallel arrays passed to SQL_Builder. Each name must
            ' sit at the same index as its value, so add or reorder entries in both together.
            Dim FieldList_ As Object = New Object() {GN_Company_ID, FromMonthlySalary, ToMonthlySalary, TaxRateInPercent, RowDesc, UniqueIdentifierValue, InsertedBy, FDateInsert, FTimeInsert}
            Dim FieldValue_ As Object = New Object() {CompanyID_, FromMonthlySalary_, ToMonthlySalary_, TaxRateInPercent_, RowDesc_, UniqueIdentifierValue_, CurrentUserID_, FDateInsert_, FTimeInsert_}
            icmd = SQL_Builder.Build_Insert_Command(TableName_, FieldList_, FieldValue_)
            icmd.Connection = Me.Connection_
            icmd.Transaction = Me.Transaction_
            icmd.ExecuteNonQuery()
            Insert_ = True
        Catch SqlExc As SqlException
            Err_.ErrDesc = SqlExc.Message
            Err_.ErrNumber = Err.Number & "/" & SqlExc.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Insert_"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Insert_"
        Finally
            icmd.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Same error contract as Insert_: False with Err_ filled on any exception, and True even if no
    ''' row had this RowID, because the affected-row count is not checked. GN_Company_ID is not in
    ''' the field list, so an update never moves a bracket to another company.
    ''' </summary>
    Public Function Update_(ByVal RowID_ As Long, ByVal FromMonthlySalary_ As Decimal, ByVal ToMonthlySalary_ As Decimal, ByVal TaxRateInPercent_ As Decimal, ByVal RowDesc_ As String, ByVal IsActive_ As Boolean) As Boolean
        Update_ = False
        Dim ucmd As New SqlCommand
        Dim CurrentUserID_ As Integer
        Dim FDateUpdate_ As String
        Dim FTimeUpdate_ As String
        Dim UpdateServerDateTime_ As String
        Dim RowUpdateVersion_ As String
        Try
            CurrentUserID_ = PublicVariables.CurrentUserInfo_.RowID
            FDateUpdate_ = WelmeviaLibrary.FarsiDate.strFarsiDate
            FTimeUpdate_ = Common.MyFormatTime
            ' Unlike the other values, these two strings carry SQL expression text (GETDATE() and
            ' RowUpdateVersion + 1) rather than plain data, marked with the prefix for
            ' SQL_Builder.
            UpdateServerDateTime_ = "<<Sql_Keyword>> GETDATE() "
            RowUpdateVersion_ = "<<Sql_Keyword>> (RowUpdateVersion + 1) "
            Dim FieldList_ As Object = New Object() {FromMonthlySalary, ToMonthlySalary, TaxRateInPercent, IsActive, RowDesc, UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime, RowUpdateVersion}
            Dim FieldValue_ As Object = New Object() {FromMonthlySalary_, ToMonthlySalary_, TaxRateInPercent_, IsActive_, RowDesc_, CurrentUserID_, FDateUpdate_, FTimeUpdate_, UpdateServerDateTime_, RowUpdateVersion_}
            ' The WHERE text refers to @RowID, so the parameter added below must keep exactly that
            ' name.
            ucmd = SQL_Builder.Build_Update_Command(TableName_, FieldList_, FieldValue_, "(" & RowID & " = @" & _
            RowID & ")")
            ucmd.Connection = Me.Connection_
            ucmd.Transaction = Me.Transaction_
            ucmd.Parameters.AddWithValue("@RowID", RowID_)
            ucmd.ExecuteNonQuery()
            Update_ = True
        Catch SqlExc As SqlException
            Err_.ErrDesc = SqlExc.Message
            Err_.ErrNumber = Err.Number & "/" & SqlExc.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Update_"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Update_"
        Finally
            ucmd.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Deletes by RowID alone, with no company filter. It returns True whenever the command runs
    ''' without an exception, including when no row matched.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Long) As Boolean
        Delete_ = False
        Dim dcmd As New SqlCommand
        Try
            Dim FieldList_ As Object = New Object() {RowID}
            Dim FieldValue_ As Object = New Object() {RowID_}
            dcmd = SQL_Builder.Build_Delete_Command(TableName_, FieldList_, FieldValue_)
            dcmd.Connection = Me.Connection_
            dcmd.Transaction = Me.Transaction_
            dcmd.ExecuteNonQuery()
            Delete_ = True
        Catch SqlExc As SqlException
            Err_.ErrDesc = SqlExc.Message
            Err_.ErrNumber = Err.Number & "/" & SqlExc.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Delete_"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Delete_"
        Finally
            dcmd.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Unlike the write methods, this logs to Err_ and then rethrows. A missing row is not an
    ''' error: it yields an empty table, which CanEdit and CanDelete test through Rows.Count.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable
        Dim ds As New DataSet
        Dim da As New SqlDataAdapter
        Dim cn As New SqlConnection(PublicVariables.CnString)
        Dim cmd As New SqlCommand
        Try
            cn.Open()
            cmd = SQL_Builder.Build_SelectAll_Command(TableName_, RowID & " = @" & RowID)
            cmd.Connection = cn
            cmd.Parameters.AddWithValue("@RowID", RowID_)
            da.SelectCommand = cmd
            da.Fill(ds)
        Catch SqlExc As SqlException
            Err_.ErrDesc = SqlExc.Message
            Err_.ErrNumber = Err.Number & "/" & SqlExc.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
            Throw
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
            Throw
        Finally
            cmd.Dispose()
            da.Dispose()
            ' The connection is local to this call, so it is closed here whether Fill succeeded or
            ' threw.
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try
        Return ds.Tables(0)
    End Function
    ''' <summary>
    ''' Where_ is appended after "WHERE (1=1)" on the outer query, so it must be empty or begin with
    ''' AND. Because it filters the wrapped result Q, it can use the joined InsertedBy_N and
    ''' UpdatedBy_N columns as well as the table's own columns.
    ''' </summary>
    Public Function Select_All(ByVal IsActive_ As Enums.IsActive, ByVal Where_ As String) As DataTable
        Dim ds As New DataSet
        Dim da As New SqlDataAdapter
        Dim cn As New SqlConnection(PublicVariables.CnString)
        Dim cmd As New SqlCommand
        Try
            Dim IsActiveStr_ As String = ""
            ' An enum value other than the three handled cases leaves the filter empty, the same
            ' as All.
            Select Case IsActive_
                Case Enums.IsActive.All
                    IsActiveStr_ = ""
                Case Enums.IsActive.OnlyActives
                    IsActiveStr_ = "and (A.IsActive=1)"
                Case Enums.IsActive.OnlyInActives
                    IsActiveStr_ = "and (A.IsActive=0)"
            End Select

            Dim txt_allquery As String = ""
            txt_allquery = ""
            txt_allquery &= "SELECT A.*" & vbNewLine
            txt_allquery &= ",U1.RowName AS InsertedBy_N" & vbNewLine
            txt_allquery &= ",U2.RowName AS UpdatedBy_N" & vbNewLine
            txt_allquery &= "FROM " & TableName_ & " A " & vbNewLine
            ' LEFT JOINs keep a bracket row even when its InsertedBy or UpdatedBy has no matching
            ' SC_UserInfo row; the name column is then NULL.
            txt_allquery &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbNewLine
            txt_allquery &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbNewLine
            txt_allquery &= "WHERE (1=1)" & vbNewLine
            ' Limits results to the current company in all cases; the value is bound as a
            ' parameter below.
            txt_allquery &= "AND (A." & GN_Company_ID & " = @" & GN_Company_ID & ")" & vbNewLine
            txt_allquery &= IsActiveStr_ & vbNewLine



            Dim txt_select_all As String = ""
            ' READ UNCOMMITTED lets this read return rows from other transactions that have not
            ' committed yet.
            txt_select_all &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            txt_select_all &= "SELECT * FROM " & vbNewLine
            txt_select_all &= "(" & txt_allquery & ")Q" & vbNewLine
            txt_select_all &= "WHERE (1=1) " & vbNewLine
            txt_select_all &= Where_ & vbNewLine
            txt_select_all &= "" & vbNewLine

            cn.Open()
            cmd.Connection = cn
            cmd.CommandType = CommandType.Text
            cmd.CommandText = txt_select_all
            cmd.Parameters.AddWithValue("@" & GN_Company_ID, PublicVariables.CurrentCompanyInfo_.RowID)

            da.SelectCommand = cmd
            da.Fill(ds)

        Catch SqlExc As SqlException
            Err_.ErrDesc = SqlExc.Message
            Err_.ErrNumber = Err.Number & "/" & SqlExc.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Select_All"
            Throw
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Select_All"
            Throw
        Finally
            cmd.Dispose()
            da.Dispose()
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try
        Return ds.Tables(0)
    End Function
    ''' <summary>
    ''' Returns the highest upper bound among the company's 0% brackets. For example, with brackets
    ''' 0–10,000,000 at 0% and 10,000,001–20,000,000 at 10%, the result is 10,000,000. Errors are
    ''' logged to Err_ and swallowed, leaving the initial 0.
    ''' </summary>
    Public Function Get_TaxExempt() As Decimal
        Dim ReturnVal_ As Decimal = 0
        Dim cn As New SqlConnection(PublicVariables.CnString)
        Dim cmd As New SqlCommand
        Try
            Dim txt_select_all_ As String = ""
            txt_select_all_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            ' MAX yields NULL when the company has no 0% bracket. That NULL goes to
            ' GetNumericValue with 0 as its fallback argument.
            txt_select_all_ &= "SELECT MAX(A.ToMonthlySalary) " & vbNewLine
            txt_select_all_ &= "FROM PY_TaxTableRights A" & vbNewLine
            txt_select_all_ &= "WHERE (A." & GN_Company_ID & " = @" & GN_Company_ID & ")" & vbNewLine
            txt_select_all_ &= "AND (A." & Me.TaxRateInPercent & " = 0)" & vbNewLine
            txt_select_all_ &= "" & vbNewLine
            cn.Open()
            cmd.Connection = cn
            ' CommandTimeout is in seconds, so 2000 allows a wait of more than half an hour.
            cmd.CommandTimeout = 2000
            cmd.CommandType = CommandType.Text
            cmd.CommandText = txt_select_all_
            cmd.Parameters.AddWithValue("@" & GN_Company_ID, PublicVariables.CurrentCompanyInfo_.RowID)
            ReturnVal_ = Validating.GetNumericValue(cmd.ExecuteScalar, 0)
        Catch SqlExc As SqlException
            Err_.ErrDesc = SqlExc.Message
            Err_.ErrNumber = Err.Number & "/" & SqlExc.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Get_TaxExempt"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Get_TaxExempt"
        Finally
            ' Only the reference is cleared; the command is not disposed here, unlike in the other
            ' methods.
            cmd = Nothing
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try
        Return ReturnVal_
    End Function
    ''' <summary>
    ''' Looks up the rate of the bracket containing the salary. A result of 0 can mean a 0% bracket,
    ''' no matching bracket (a gap in the ranges), or a logged error, so check Err_ when the
    ''' difference matters.
    ''' </summary>
    Public Function Get_TaxRateInPercent(ByVal MonthlySalary_ As Decimal) As Decimal
        Dim ReturnVal_ As Decimal = 0
        Dim cn As New SqlConnection(PublicVariables.CnString)
        Dim cmd As New SqlCommand
        Try
            Dim txt_select_all_ As String = ""
            txt_select_all_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            txt_select_all_ &= "SELECT TOP(1) A.TaxRateInPercent " & vbNewLine
            txt_select_all_ &= "FROM PY_TaxTableRights A" & vbNewLine
            txt_select_all_ &= "WHERE (A." & GN_Company_ID & " = @" & GN_Company_ID & ")" & vbNewLine
            ' BETWEEN includes both ends. A salary exactly equal to one bracket's ToMonthlySalary
            ' and another's FromMonthlySalary matches both rows, and TOP(1) has no ORDER BY to
            ' choose between them.
            txt_select_all_ &= "AND (@MonthlySalary BETWEEN A.FromMonthlySalary AND A.ToMonthlySalary)" & vbNewLine
            txt_select_all_ &= "" & vbNewLine
            cn.Open()
            cmd.Connection = cn
            cmd.CommandTimeout = 2000
            cmd.CommandType = CommandType.Text
            cmd.CommandText = txt_select_all_
            With cmd
                .Parameters.AddWithValue("@" & GN_Company_ID, PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@MonthlySalary", MonthlySalary_)
            End With
            ReturnVal_ = Validating.GetNumericValue(cmd.ExecuteScalar, 0)
        Catch SqlExc As SqlException
            Err_.ErrDesc = SqlExc.Message
            Err_.ErrNumber = Err.Number & "/" & SqlExc.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Get_TaxRateInPercent"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Get_TaxRateInPercent"
        Finally
            cmd = Nothing
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try
        Return ReturnVal_
    End Function

    ''' <summary>
    ''' Only checks that the row still exists; no other business rule is applied. A database error
    ''' in Select_By_RowID is rethrown from there, so this method throws rather than returning
    ''' False.
    ''' </summary>
    Public Function CanEdit(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
        Dim ReturnVal_ As Boolean = False
        ' Clears earlier error state first, so a stale description is not shown by MsgErr or read
        ' by the caller.
        Err_.ClearErr()
        If Me.Select_By_RowID(RowID_).Rows.Count = 0 Then
            Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
        Else
            ReturnVal_ = True
        End If
        ' Shows the stored message only when the check failed and the caller asked for it;
        ' otherwise the message stays in Err_ for the caller.
        If ReturnVal_ = False And IsShowErrMsg_ = True Then Err_.MsgErr()
        Return ReturnVal_
    End Function
    ''' <summary>
    ''' Same existence-only check as CanEdit, with its own message. Nothing here checks whether
    ''' other tables depend on the bracket.
    ''' </summary>
    Public Function CanDelete(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
        Dim ReturnVal_ As Boolean = False
        Err_.ClearErr()
        If Me.Select_By_RowID(RowID_).Rows.Count = 0 Then
            Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
        Else
            ReturnVal_ = True
        End If
        If ReturnVal_ = False And IsShowErrMsg_ = True Then Err_.MsgErr()
        Return ReturnVal_
    End Function
End Class
End Namespace
