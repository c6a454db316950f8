Imports System.Data.SqlClient
Imports ERP_Common
Imports WelmeviaLibrary
Imports WelmeviaLibrary.WelmeviaSQL

Namespace Payroll_V2
''' <summary>
''' Data-access class for PY_V2_Contract rows. Inserts, updates and deletes run on whatever
''' Connection and Transaction the caller has set. The select methods open their own connection from
''' PublicVariables.CnString instead. Write methods report failure through their Boolean result and
''' PublicVariables.Err_, while select methods record the error and rethrow it.
''' </summary>
Public Class PY_V2_Contract

    ''' <summary>
    ''' Prefix for ErrRutine, so a failure in Insert_ is recorded as
    ''' "ERP_DatabaseLayer.Payroll.PY_V2_Contract.Insert_".
    ''' </summary>
    Const ClassFullName_ As String = "ERP_DatabaseLayer.Payroll.PY_V2_Contract."

#Region "Table"
    ''' <summary>
    ''' Table name handed to SQL_Builder. Select_All does not use it and names the table literally
    ''' in its SQL text.
    ''' </summary>
    Public Const TableName_ As String = "PY_V2_Contract"

    ''' <summary>
    ''' Column-name constants. They fill the column arrays passed to SQL_Builder and the RowID
    ''' filters, so renaming a column here changes the generated SQL.
    ''' </summary>
    Public Const RowID As String = "RowID"
    Public Const GN_Company_ID As String = "GN_Company_ID"
    Public Const GN_Person_GN_Fix_PersonType_ID As String = "GN_Person_GN_Fix_PersonType_ID"
    Public Const PY_V2_Fix_EmploymentType_ID As String = "PY_V2_Fix_EmploymentType_ID"
    Public Const PY_V2_Fix_TaxGroup_ID As String = "PY_V2_Fix_TaxGroup_ID"
    Public Const PY_V2_TaxArea_ID As String = "PY_V2_TaxArea_ID"
    Public Const PY_V2_TaminArea_ID As String = "PY_V2_TaminArea_ID"
    Public Const PY_V2_SupportingInsuranceArea_ID As String = "PY_V2_SupportingInsuranceArea_ID"
    Public Const ContractNo As String = "ContractNo"
    Public Const FDate As String = "FDate"
    Public Const MDate As String = "MDate"
    Public Const FDateExpire As String = "FDateExpire"
    Public Const MDateExpire As String = "MDateExpire"
    Public Const FDateEnd As String = "FDateEnd"
    Public Const MDateEnd As String = "MDateEnd"
    Public Const FDateEmployment As String = "FDateEmployment"
    Public Const MDateEmployment As String = "MDateEmployment"
    Public Const INS_Job_Code As String = "INS_Job_Code"
    Public Const INS_Job_Desc As String = "INS_Job_Desc"
    Public Const IsCoveredByInsuranceTamin As String = "IsCoveredByInsuranceTamin"
    Public Const IsHardJob As String = "IsHardJob"
    Public Const IsEmployerInsuranceException As String = "IsEmployerInsuranceException"
    Public Const EmployerInsuranceExceptionPercent As String = "EmployerInsuranceExceptionPercent"
    Public Const IsUnemploymentException As String = "IsUnemploymentException"
    Public Const IsSupportingInsurance As String = "IsSupportingInsurance"
    Public Const IsActive As String = "IsActive"
    Public Const RowDesc As String = "RowDesc"

    ''' <summary>
    ''' Audit columns. Insert_ fills InsertedBy, FDateInsert and FTimeInsert, and Update_ fills the
    ''' four update columns plus RowUpdateVersion. Neither method lists InsertServerDateTime.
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
#End Region

    ''' <summary>
    ''' Transaction given to every command built by Insert_, Update_ and Delete_. It must belong to
    ''' Connection_ when both are set.
    ''' </summary>
    Dim Transaction_ As System.Data.SqlClient.SqlTransaction
    Public Property Transaction() As System.Data.SqlClient.SqlTransaction
        Get
            Return Transaction_
        End Get
        Set(ByVal Value As System.Data.SqlClient.SqlTransaction)
            Transaction_ = Value
        End Set
    End Property

    ''' <summary>
    ''' Connection used only by the write methods. If it is Nothing, ExecuteNonQuery throws, and the
    ''' write method catches this and returns False.
    ''' </summary>
    Dim Connection_ As System.Data.SqlClient.SqlConnection
    Public Property Connection() As System.Data.SqlClient.SqlConnection
        Get
            Return Connection_
        End Get
        Set(ByVal Value As System.Data.SqlClient.SqlConnection)
            Connection_ = Value
        End Set
    End Property


    ''' <summary>
    ''' Binds the write methods to a caller-owned connection and transaction, so several writes can
    ''' commit or roll back together. This class never opens, commits or closes them.
    ''' </summary>
    Public Sub New(ByVal _Transaction As System.Data.SqlClient.SqlTransaction, ByVal _Connection As System.Data.SqlClient.SqlConnection)
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub

    ''' <summary>
    ''' Leaves Connection and Transaction as Nothing. Set them through the properties before calling
    ''' a write method; the select and Can* methods work without them.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Adds one contract for the current company and current user. The three area IDs take -1 to
    ''' mean "none". Returns True once ExecuteNonQuery completes. On any exception it returns False
    ''' and leaves the details in PublicVariables.Err_, without rethrowing.
    ''' </summary>
    Public Function Insert_(ByVal GN_Person_GN_Fix_PersonType_ID_ As Long , _
         ByVal PY_V2_Fix_EmploymentType_ID_ As Integer , _
         ByVal PY_V2_Fix_TaxGroup_ID_ As Integer , _
         ByVal PY_V2_TaxArea_ID_ As Object , _
         ByVal PY_V2_TaminArea_ID_ As Object , _
         ByVal PY_V2_SupportingInsuranceArea_ID_ As Object , _
         ByVal ContractNo_ As Long , _
         ByVal FDate_ As String , _
         ByVal FDateExpire_ As String , _
         ByVal FDateEnd_ As String , _
         ByVal FDateEmployment_ As String , _
         ByVal INS_Job_Code_ As String , _
         ByVal INS_Job_Desc_ As String , _
         ByVal IsCoveredByInsuranceTamin_ As Boolean , _
         ByVal IsHardJob_ As Boolean , _
         ByVal IsEmployerInsuranceException_ As Boolean , _
         ByVal EmployerInsuranceExceptionPercent_ As Decimal, _
         ByVal IsUnemploymentException_ As Boolean , _
         ByVal IsSupportingInsurance_ As Boolean , _
         ByVal RowDesc_ As String , _
         ByVal UniqueIdentifierValue_ As String) As Boolean

        Dim IsSuccess As Boolean = False
        Dim SQLC As New System.Data.SqlClient.SqlCommand

        Try
            ' Each F-date string is paired with the Date that FarsiDate.En_Date returns for it.
            ' That Date fills the matching M column, so both forms are stored together. A
            ' conversion failure here falls to the general Catch.
            Dim FDate_M As Date = FarsiDate.En_Date(FDate_)
            Dim FDateExpire_M As Date = FarsiDate.En_Date(FDateExpire_)
            Dim FDateEnd_M As Date = FarsiDate.En_Date(FDateEnd_)
            Dim FDateEmployment_M As Date = FarsiDate.En_Date(FDateEmployment_)

            ' A -1 area ID means "no area" and is stored as NULL. This is why these parameters are
            ' Object rather than Integer: they must be able to hold DBNull.Value.
            If PY_V2_TaxArea_ID_ = -1 Then PY_V2_TaxArea_ID_ = DBNull.Value
            If PY_V2_TaminArea_ID_ = -1 Then PY_V2_TaminArea_ID_ = DBNull.Value
            If PY_V2_SupportingInsuranceArea_ID_ = -1 Then PY_V2_SupportingInsuranceArea_ID_ = DBNull.Value

            ' Company and inserting user come from the session in PublicVariables, not from
            ' parameters. A contract is therefore always created under the company currently
            ' selected.
            Dim GN_Company_ID_ As Integer = PublicVariables.CurrentCompanyInfo_.RowID
            Dim InsertedBy_ As Integer = PublicVariables.CurrentUserInfo_.RowID
            ' Insert date and time are taken from the client clock as formatted strings.
            Dim FDateInsert_ As String = FarsiDate.strFarsiDate
            Dim FTimeInsert_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()

            ' Column and value arrays are laid out in the same order, each value at its column's
            ' index. Adding, removing or reordering a column means changing both arrays at the
            ' same position. IsActive is not in this list.
            Dim ColumnNames_() As Object = New Object() {GN_Company_ID, _
                 GN_Person_GN_Fix_PersonType_ID, _
                 PY_V2_Fix_EmploymentType_ID, _
                 PY_V2_Fix_TaxGroup_ID, _
                 PY_V2_TaxArea_ID, _
                 PY_V2_TaminArea_ID, _
                 PY_V2_SupportingInsuranceArea_ID, _
                 ContractNo, _
                 FDate, _
                 MDate, _
                 FDateExpire, _
                 MDateExpire, _
                 FDateEnd, _
                 MDateEnd, _
                 FDateEmployment, _
                 MDateEmployment, _
                 INS_Job_Code, _
                 INS_Job_Desc, _
                 IsCoveredByInsuranceTamin, _
                 IsHardJob, _
                 IsEmployerInsuranceException, _
                 EmployerInsuranceExceptionPercent, _
                 IsUnemploymentException, _
                 IsSupportingInsurance, _
                 RowDesc, _
                 UniqueIdentifierValue, _
                 InsertedBy, _
                 FDateInsert, _
                 FTimeInsert}
            Dim Values_() As Object = New Object() {GN_Company_ID_, _
                 GN_Person_GN_Fix_PersonType_ID_, _
                 PY_V2_Fix_EmploymentType_ID_, _
                 PY_V2_Fix_TaxGroup_ID_, _
                 PY_V2_TaxArea_ID_, _
                 PY_V2_TaminArea_ID_, _
                 PY_V2_SupportingInsuranceArea_ID_, _
                 ContractNo_, _
                 FDate_, _
                 FDate_M, _
                 FDateExpire_, _
                 FDateExpire_M, _
                 FDateEnd_, _
                 FDateEnd_M, _
                 FDateEmployment_, _
                 FDateEmployment_M, _
                 INS_Job_Code_, _
                 INS_Job_Desc_, _
                 IsCoveredByInsuranceTamin_, _
                 IsHardJob_, _
                 IsEmployerInsuranceException_, _
                 EmployerInsuranceExceptionPercent_, _
                 IsUnemploymentException_, _
                 IsSupportingInsurance_, _
                 RowDesc_, _
                 UniqueIdentifierValue_, _
                 InsertedBy_, _
                 FDateInsert_, _
                 FTimeInsert_}

            ' The builder returns a new command, replacing the one created above. The connection
            ' and transaction are attached afterwards, so they must be set on this returned
            ' object.
            SQLC = SQL_Builder.Build_Insert_Command(TableName_, ColumnNames_, Values_)
            SQLC.Connection = Connection_
            SQLC.Transaction = Transaction_

            ' The affected-row count is ignored; completing without an exception is what counts as
            ' success.
            SQLC.ExecuteNonQuery()

            IsSuccess = True
        Catch sqlExc As SqlException
            ' For SQL errors, ErrNumber combines the VB Err.Number and the SqlException ErrorCode,
            ' joined by "/".
            PublicVariables.Err_.ErrDesc = sqlExc.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & sqlExc.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Insert_"
        Catch exc As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Insert_"
        Finally
            ' Runs on success and failure alike, disposing whichever command SQLC refers to at
            ' this point.
            SQLC.Dispose()
        End Try

        Return IsSuccess
    End Function

    ''' <summary>
    ''' Overwrites the editable fields of the row whose RowID matches. GN_Company_ID, InsertedBy and
    ''' UniqueIdentifierValue are left unchanged. Unlike Insert_, it also sets IsActive. Error
    ''' handling and the return value work as in Insert_.
    ''' </summary>
    Public Function Update_(ByVal RowID_ As Long , _
         ByVal GN_Person_GN_Fix_PersonType_ID_ As Long , _
         ByVal PY_V2_Fix_EmploymentType_ID_ As Integer , _
         ByVal PY_V2_Fix_TaxGroup_ID_ As Integer , _
         ByVal PY_V2_TaxArea_ID_ As Object , _
         ByVal PY_V2_TaminArea_ID_ As Object , _
         ByVal PY_V2_SupportingInsuranceArea_ID_ As Object , _
         ByVal ContractNo_ As Long , _
         ByVal FDate_ As String , _
         ByVal FDateExpire_ As String , _
         ByVal FDateEnd_ As String , _
         ByVal FDateEmployment_ As String , _
         ByVal INS_Job_Code_ As String , _
         ByVal INS_Job_Desc_ As String , _
         ByVal IsCoveredByInsuranceTamin_ As Boolean , _
         ByVal IsHardJob_ As Boolean , _
         ByVal IsEmployerInsuranceException_ As Boolean , _
         ByVal EmployerInsuranceExceptionPercent_ As Decimal, _
         ByVal IsUnemploymentException_ As Boolean , _
         ByVal IsSupportingInsurance_ As Boolean , _
         ByVal RowDesc_ As String , _
         ByVal IsActive_ As Boolean) As Boolean

        Dim IsSuccess As Boolean = False
        Dim SQLC As New System.Data.SqlClient.SqlCommand
        Try
            Dim FDate_M As Date = FarsiDate.En_Date(FDate_)
            Dim FDateExpire_M As Date = FarsiDate.En_Date(FDateExpire_)
            Dim FDateEnd_M As Date = FarsiDate.En_Date(FDateEnd_)
            Dim FDateEmployment_M As Date = FarsiDate.En_Date(FDateEmployment_)

            ' The same -1 convention as in Insert_: a -1 clears the area link to NULL.
            If PY_V2_TaxArea_ID_ = -1 Then PY_V2_TaxArea_ID_ = DBNull.Value
            If PY_V2_TaminArea_ID_ = -1 Then PY_V2_TaminArea_ID_ = DBNull.Value
            If PY_V2_SupportingInsuranceArea_ID_ = -1 Then PY_V2_SupportingInsuranceArea_ID_ = DBNull.Value

            ' Updating user, date and time come from the session and the client clock, as in
            ' Insert_.
            Dim UpdatedBy_ As Integer = PublicVariables.CurrentUserInfo_.RowID
            Dim FDateUpdate_ As String = FarsiDate.strFarsiDate
            Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()
            ' These two values are not data but strings that start with the <<Sql_Keyword>> marker
            ' and carry a SQL expression. With the constant RowUpdateVersion = "RowUpdateVersion",
            ' the second becomes "<<Sql_Keyword>> (RowUpdateVersion + 1) ", which refers to the
            ' column's own current value.
            Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
            Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (" & RowUpdateVersion & " + 1) "

            ' The same positional pairing as in Insert_, but with 30 entries. The last two pair
            ' the server time and version columns with the keyword strings above.
            Dim ColumnNames_() As Object = New Object() {GN_Person_GN_Fix_PersonType_ID, _
                 PY_V2_Fix_EmploymentType_ID, _
                 PY_V2_Fix_TaxGroup_ID, _
                 PY_V2_TaxArea_ID, _
                 PY_V2_TaminArea_ID, _
                 PY_V2_SupportingInsuranceArea_ID, _
                 ContractNo, _
                 FDate, _
                 MDate, _
                 FDateExpire, _
                 MDateExpire, _
                 FDateEnd, _
                 MDateEnd, _
                 FDateEmployment, _
                 MDateEmployment, _
                 INS_Job_Code, _
                 INS_Job_Desc, _
                 IsCoveredByInsuranceTamin, _
                 IsHardJob, _
                 IsEmployerInsuranceException, _
                 EmployerInsuranceExceptionPercent, _
                 IsUnemploymentException, _
                 IsSupportingInsurance, _
                 IsActive, _
                 RowDesc, _
                 UpdatedBy, _
                 FDateUpdate, _
                 FTimeUpdate, _
                 UpdateServerDateTime, _
                 RowUpdateVersion}
            Dim Values_() As Object = New Object() {GN_Person_GN_Fix_PersonType_ID_, _
                 PY_V2_Fix_EmploymentType_ID_, _
                 PY_V2_Fix_TaxGroup_ID_, _
                 PY_V2_TaxArea_ID_, _
                 PY_V2_TaminArea_ID_, _
                 PY_V2_SupportingInsuranceArea_ID_, _
                 ContractNo_, _
                 FDate_, _
                 FDate_M, _
                 FDateExpire_, _
                 FDateExpire_M, _
                 FDateEnd_, _
                 FDateEnd_M, _
                 FDateEmployment_, _
                 FDateEmployment_M, _
                 INS_Job_Code_, _
                 INS_Job_Desc_, _
                 IsCoveredByInsuranceTamin_, _
                 IsHardJob_, _
                 IsEmployerInsuranceException_, _
                 EmployerInsuranceExceptionPercent_, _
                 IsUnemploymentException_, _
                 IsSupportingInsurance_, _
                 IsActive_, _
                 RowDesc_, _
                 UpdatedBy_, _
                 FDateUpdate_, _
                 FTimeUpdate_, _
                 UpdateServerDateTime_, _
                 RowUpdateVersion_}

            ' The filter names the parameter @RowID but supplies no value. The value is added to
            ' the returned command just below.
            SQLC = SQL_Builder.Build_Update_Command(TableName_, ColumnNames_, Values_, "(" & RowID & " = @RowID)")
            SQLC.Connection = Connection_
            SQLC.Transaction = Transaction_

            ' A RowID that matches no row still completes without error, so Update_ returns True
            ' even though nothing changed.
            SQLC.Parameters.AddWithValue("@RowID", RowID_)

            SQLC.ExecuteNonQuery()
            IsSuccess = True

        Catch sqlExc As SqlException
            PublicVariables.Err_.ErrDesc = sqlExc.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & sqlExc.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_"
        Catch exc As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_"
        Finally
            SQLC.Dispose()
        End Try

        Return IsSuccess
    End Function


    ''' <summary>
    ''' Deletes by RowID within Connection_ and Transaction_. It returns True even when no row
    ''' matched, and False with Err_ filled on an exception.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Long) As Boolean

        Dim IsSuccess As Boolean = False
        Dim SQLC As New System.Data.SqlClient.SqlCommand
        Try


            ' A single-element column and value pair, which the builder receives as the delete
            ' condition.
            Dim ColumnNames_() As Object = New Object() {RowID}
            Dim Values_() As Object = New Object() {RowID_}

            SQLC = SQL_Builder.Build_Delete_Command(TableName_, ColumnNames_, Values_)
            SQLC.Connection = Connection_
            SQLC.Transaction = Transaction_
            SQLC.ExecuteNonQuery()
            IsSuccess = True

        Catch sqlExc As SqlException
            PublicVariables.Err_.ErrDesc = sqlExc.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & sqlExc.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Delete_"
        Catch exc As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Delete_"
        Finally
            SQLC.Dispose()
        End Try

        Return IsSuccess
    End Function


    ''' <summary>
    ''' Returns every column of the row with this RowID. The table has no rows when none match,
    ''' which CanEdit and CanDelete rely on. It opens its own connection from CnString rather than
    ''' using Connection_ and Transaction_. Errors are recorded in Err_ and then rethrown.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable
        Dim DS As New DataSet
        Dim DA As New SqlDataAdapter
        Dim CN As New System.Data.SqlClient.SqlConnection(PublicVariables.CnString)
        Dim sqlCom As New System.Data.SqlClient.SqlCommand

        Try
            CN.Open()
            ' The builder supplies the SELECT text. The @RowID value is bound afterwards on the
            ' same command.
            sqlCom = SQL_Builder.Build_SelectAll_Command(TableName_, RowID & " = @RowID")

            sqlCom.Connection = CN
            sqlCom.Parameters.AddWithValue("@RowID", RowID_)

            DA.SelectCommand = sqlCom
            DA.Fill(DS)
        Catch sqlExc As SqlException
            PublicVariables.Err_.ErrDesc = sqlExc.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & sqlExc.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
            ' Rethrowing means the caller receives the exception, and Err_ already describes it.
            Throw
        Catch exc As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
            Throw
        Finally
            sqlCom.Dispose()
            DA.Dispose()
            ' The connection is closed only if Open succeeded, so a failed Open does not raise a
            ' second error here.
            If CN.State = ConnectionState.Open Then CN.Close()
        End Try

        ' DA.Fill adds one table for the single SELECT, so Tables(0) holds the result.
        Return DS.Tables(0)
    End Function

    ''' <summary>
    ''' Lists the current company's contracts together with display codes and names from the related
    ''' tables. IsActive_ filters on the active flag. Where_ and SortFileds_ are appended as raw SQL
    ''' text. Errors are recorded in Err_ and rethrown.
    ''' </summary>
    Public Function Select_All(ByVal IsActive_ As ERP_Common.Enums.IsActive, ByVal Where_ As String, ByVal SortFileds_ As String) As DataTable
        Dim DS As New DataSet
        Dim DA As New SqlDataAdapter
        Dim CN As New System.Data.SqlClient.SqlConnection(PublicVariables.CnString)
        Dim sqlCom As New System.Data.SqlClient.SqlCommand

        Try

            ' Each fragment starts with "and" because it follows the company condition. All, or
            ' any value not listed, adds no filter.
            Dim ActiveWhere_ As String = ""
            Select Case IsActive_
                Case Enums.IsActive.All
                    ActiveWhere_ = ""
                Case Enums.IsActive.OnlyActives
                    ActiveWhere_ = "and (A.IsActive=1)"
                Case Enums.IsActive.OnlyDeActives
                    ActiveWhere_ = "and (A.IsActive=0)"
            End Select

            ' The inner query uses LEFT JOINs throughout. A contract with a NULL area ID or a
            ' missing lookup row is therefore still returned, with NULL in the matching _C or _N
            ' column.
            Dim SQL As String = ""
            SQL &= "" & vbCrLf
            SQL &= "SELECT A.*" & vbCrLf
            SQL &= ",PFPT.RowCode AS GN_Person_GN_Fix_PersonType_ID_C" & vbCrLf
            SQL &= ",P.RowCode AS GN_Person_ID_C" & vbCrLf
            SQL &= ",P.RowName AS GN_Person_ID_N" & vbCrLf
            SQL &= ",FET.Caption_1 AS PY_V2_Fix_EmploymentType_ID_N" & vbCrLf
            SQL &= ",FTG.Caption_1 AS PY_V2_Fix_TaxGroup_ID_N" & vbCrLf
            SQL &= ",TA.RowName AS PY_V2_TaxArea_ID_N" & vbCrLf
            SQL &= ",TMA.RowName AS PY_V2_TaminArea_ID_N" & vbCrLf
            SQL &= ",SIA.RowName AS PY_V2_SupportingInsuranceArea_ID_N" & vbCrLf
            SQL &= ",U1.RowName AS InsertedBy_N" & vbCrLf
            SQL &= ",U2.RowName AS UpdatedBy_N" & vbCrLf
            SQL &= "FROM PY_V2_Contract A " & vbCrLf
            ' The person is reached through GN_Person_GN_Fix_PersonType. GN_Person_ID_C and _N
            ' depend on that link row existing.
            SQL &= "LEFT JOIN GN_Person_GN_Fix_PersonType PFPT ON A.GN_Person_GN_Fix_PersonType_ID = PFPT.RowID" & vbCrLf
            SQL &= "LEFT JOIN GN_Person P ON PFPT.GN_Person_ID = P.RowID" & vbCrLf
            SQL &= "LEFT JOIN PY_V2_Fix_EmploymentType FET ON A.PY_V2_Fix_EmploymentType_ID = FET.RowID" & vbCrLf
            SQL &= "LEFT JOIN PY_V2_Fix_TaxGroup FTG ON A.PY_V2_Fix_TaxGroup_ID = FTG.RowID" & vbCrLf
            SQL &= "LEFT JOIN PY_V2_TaxArea TA ON A.PY_V2_TaxArea_ID = TA.RowID" & vbCrLf
            SQL &= "LEFT JOIN PY_V2_TaminArea TMA ON A.PY_V2_TaminArea_ID = TMA.RowID" & vbCrLf
            SQL &= "LEFT JOIN PY_V2_SupportingInsuranceArea SIA ON A.PY_V2_SupportingInsuranceArea_ID = SIA.RowID" & vbCrLf
            SQL &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
            SQL &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
            ' WHERE (1=1) lets every later condition start with AND. Both the company filter and
            ' ActiveWhere_ rely on this.
            SQL &= "WHERE (1=1)" & vbCrLf
            SQL &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SQL &= "" & ActiveWhere_ & vbCrLf
            Dim FinalSQL As String = ""
            ' READ UNCOMMITTED applies to this command's session, so the list can include rows
            ' that other open transactions have not yet committed.
            FinalSQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            FinalSQL &= "SELECT * FROM " & vbCrLf
            ' Wrapping the inner query as Q lets Where_ and the ORDER BY refer to the computed
            ' aliases, for example "AND GN_Person_ID_N LIKE ...". A plain WHERE on the joined
            ' tables could not do this.
            FinalSQL &= "(" & SQL & ")Q" & vbCrLf
            FinalSQL &= "WHERE (1=1) " & vbCrLf
            ' Where_ follows "WHERE (1=1)", so a non-empty value must start with AND or OR. An
            ' empty string adds no condition.
            FinalSQL &= "" & Where_ & vbCrLf
            ' A blank or whitespace-only sort string falls back to RowID ascending. RowID is
            ' unambiguous in Q because only A.* supplies it.
            If SortFileds_.Trim.Length > 0 Then
                FinalSQL &= "ORDER BY " & SortFileds_ & vbCrLf
            Else
                FinalSQL &= "ORDER BY RowID ASC" & vbCrLf
            End If

            CN.Open()
            sqlCom.Connection = CN
            sqlCom.CommandType = CommandType.Text
            sqlCom.CommandText = FinalSQL
            ' The company comes from the session, never from the caller, so Where_ cannot widen
            ' the result to other companies except through its own SQL text.
            sqlCom.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
            DA.SelectCommand = sqlCom
            DA.Fill(DS)
        Catch sqlExc As SqlException
            PublicVariables.Err_.ErrDesc = sqlExc.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & sqlExc.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_All"
            Throw
        Catch exc As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_All"
            Throw
        Finally
            sqlCom.Dispose()
            DA.Dispose()
            If CN.State = ConnectionState.Open Then CN.Close()
        End Try

        ' The batch holds one SET statement and one SELECT, so Fill produces a single table.
        Return DS.Tables(0)
    End Function

    ''' <summary>
    ''' Reports whether the row still exists before it is edited. It clears Err_ first, so a failure
    ''' leaves only this check's message there. On a missing row it stores a fixed not-found
    ''' message. Errors from Select_By_RowID propagate to the caller.
    ''' </summary>
    Public Function CanEdit(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
        Dim IsSuccess As Boolean = False

        PublicVariables.Err_.ClearErr()
        If Select_By_RowID(RowID_).Rows.Count = 0 Then
            PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
        Else
            IsSuccess = True
        End If
        ' The message is shown only when the check failed and the caller asked for it. Otherwise
        ' the caller reads Err_ itself.
        If Not IsSuccess And IsShowErrMsg_ = True Then PublicVariables.Err_.MsgErr()


        Return IsSuccess
    End Function

    ''' <summary>
    ''' The same existence check as CanEdit, with a delete-specific message. Existence is the only
    ''' condition tested before a delete.
    ''' </summary>
    Public Function CanDelete(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
        Dim IsSuccess As Boolean = False

        PublicVariables.Err_.ClearErr()
        ' The row is read on a separate connection. A row inserted or deleted in an uncommitted
        ' Transaction_ may not appear as the caller expects.
        If Select_By_RowID(RowID_).Rows.Count = 0 Then
            PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
        Else
            IsSuccess = True
        End If
        If Not IsSuccess And IsShowErrMsg_ = True Then PublicVariables.Err_.MsgErr()

        Return IsSuccess
    End Function

End Class
End Namespace
