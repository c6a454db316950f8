Imports ERP_Common

Namespace Payroll_V2
    ''' <summary>
    ''' Data access for the PY_V2_Item table. Insert_, Update_, Delete_ and Update_SortIndex run on
    ''' the Connection and Transaction properties, so the caller opens, commits and closes them.
    ''' Every read opens its own connection from PublicVariables.CnString and closes it in Finally.
    ''' Write methods report failure by returning False, with details in PublicVariables.Err_. The
    ''' DataTable reads record the error and rethrow, while the scalar reads return a starting
    ''' value. Statements not keyed by RowID alone are tied to the current company in
    ''' PublicVariables.CurrentCompanyInfo_: Insert_ writes it, and the list and count queries
    ''' filter on it.
    ''' </summary>
    Public Class PY_V2_Item

        ''' <summary>
        ''' Prefix written to PublicVariables.Err_.ErrRutine. Each catch block appends a routine
        ''' name so the recorded error shows which method failed.
        ''' </summary>
        Const ClassFullName_ As String = "ERP_DatabaseLayer.Payroll.PY_V2_Item."
        '******************************************************************************
#Region "Table Definition"
        '******************************************************************************
        Public Const TableName_ As String = "PY_V2_Item" '--- نام جدول اصلی این مدل

        '----------------------------------
        Public Const RowID As String = "RowID" '--long (8)
        Public Const GN_Company_ID As String = "GN_Company_ID" '--int
        ''' <summary>
        ''' Groups names in IsUnique_RowName and is the optional filter in Select_All, where -1
        ''' means every item type.
        ''' </summary>
        Public Const PY_V2_Fix_ItemType_ID As String = "PY_V2_Fix_ItemType_ID" '--int
        Public Const PY_V2_Fix_ItemType2_ID As String = "PY_V2_Fix_ItemType2_ID" '--int
        ''' <summary>
        ''' Stored as NULL when Insert_ or Update_ receive -1. Select_All left-joins
        ''' PY_V2_Fix_CalculateForMinBase on it for the caption.
        ''' </summary>
        Public Const PY_V2_Fix_CalculateForMinBase_ID As String = "PY_V2_Fix_CalculateForMinBase_ID" '--int
        ''' <summary>
        ''' Stored as NULL when Insert_ or Update_ receive -1. Select_All left-joins
        ''' PY_V2_Fix_DenominatorType on it for the caption.
        ''' </summary>
        Public Const PY_V2_Fix_DenominatorType_ID As String = "PY_V2_Fix_DenominatorType_ID" '--int
        ''' <summary>
        ''' Insert_ and Update_ do not check uniqueness themselves. Callers check it with
        ''' IsUnique_RowName within one company and item type.
        ''' </summary>
        Public Const RowName As String = "RowName" '--nvarchar(256) (512)
        Public Const IsInsurance As String = "IsInsurance" '--bit
        Public Const IsTax As String = "IsTax" '--bit
        Public Const IsCalculateForMinWorkingTime As String = "IsCalculateForMinWorkingTime" '--bit
        Public Const Coefficient As String = "Coefficient" '--decimal(18, 3) (9)
        Public Const FixNumber As String = "FixNumber" '--decimal(18, 3) (9)
        ''' <summary>
        ''' Also mapped to NULL when the caller passes -1. A real value of -1 therefore cannot be
        ''' stored through these methods.
        ''' </summary>
        Public Const Denominator As String = "Denominator" '--decimal(18, 3) (9)
        ''' <summary>
        ''' Default ordering for Select_All and Select_RowIDsFor_RenumberSortIndex.
        ''' Get_New_SortIndex gives out the company-wide maximum plus one.
        ''' </summary>
        Public Const SortIndex As String = "SortIndex" '--decimal(18, 3) (9)
        ''' <summary>
        ''' Insert_ does not set this column, while Update_ does. Select_All and
        ''' Select_RowIDsFor_RenumberSortIndex filter on it through the IsActive enum.
        ''' </summary>
        Public Const IsActive As String = "IsActive" '--bit
        Public Const RowDesc As String = "RowDesc" '--nvarchar(256) (512)
        Public Const InsertedBy As String = "InsertedBy" '--int (4)
        Public Const UpdatedBy As String = "UpdatedBy" '--int (4)
        ''' <summary>
        ''' Filled with the text from FarsiDate.strFarsiDate rather than a datetime. The server-side
        ''' time is kept separately in the ServerDateTime columns.
        ''' </summary>
        Public Const FDateInsert As String = "FDateInsert" '--nvarchar(10) (20)
        Public Const FDateUpdate As String = "FDateUpdate" '--nvarchar(10) (20)
        Public Const FTimeInsert As String = "FTimeInsert" '--nvarchar(5) (10)
        Public Const FTimeUpdate As String = "FTimeUpdate" '--nvarchar(5) (10)
        Public Const InsertServerDateTime As String = "InsertServerDateTime" '--datetime (8)
        Public Const UpdateServerDateTime As String = "UpdateServerDateTime" '--datetime (8)
        ''' <summary>
        ''' Update_ sets this from the stored value plus one inside the SQL, not from a parameter.
        ''' </summary>
        Public Const RowUpdateVersion As String = "RowUpdateVersion" '--timestamp (8)
        ''' <summary>
        ''' Written once by Insert_ from the caller's value. Update_ leaves it unchanged.
        ''' </summary>
        Public Const UniqueIdentifierValue As String = "UniqueIdentifierValue" '--nvarchar(36) (72)

#End Region

        '******************************************************************************
#Region "Variables"
        '******************************************************************************

        Private Transaction_ As SqlClient.SqlTransaction
        ''' <summary>
        ''' Only the write methods use this connection. It must already be open. When Transaction_
        ''' is set, it must be the connection that transaction was started on, because SqlCommand
        ''' rejects a mismatched pair.
        ''' </summary>
        Private Connection_ As SqlClient.SqlConnection

        ''' <summary>
        ''' Can be set after the parameterless constructor. Each write uses whatever pair is current
        ''' when it runs.
        ''' </summary>
        Public Property Transaction As SqlClient.SqlTransaction
            Get
                Return Transaction_
            End Get
            Set(ByVal value As SqlClient.SqlTransaction)
                Transaction_ = value
            End Set
        End Property

        Public Property Connection As SqlClient.SqlConnection
            Get
                Return Connection_
            End Get
            Set(ByVal value As SqlClient.SqlConnection)
                Connection_ = value
            End Set
        End Property

        ''' <summary>
        ''' Only stores the pair for later writes and opens nothing, so the caller passes a
        ''' connection that is already open.
        ''' </summary>
        Public Sub New(ByVal _Transaction As SqlClient.SqlTransaction, ByVal _Connection As SqlClient.SqlConnection)
            Transaction_ = _Transaction
            Connection_ = _Connection
        End Sub

        ''' <summary>
        ''' Leaves Transaction and Connection as Nothing. Reads still work, but writes fail into
        ''' Err_ and return False until both properties are set.
        ''' </summary>
        Public Sub New()

        End Sub

#End Region

        '******************************************************************************
#Region "Insert"
        '******************************************************************************

        Public Function Insert_(ByVal PY_V2_Fix_ItemType_ID_ As Integer,
                                ByVal PY_V2_Fix_ItemType2_ID_ As Integer,
                                ByVal PY_V2_Fix_CalculateForMinBase_ID_ As Object,
                                ByVal PY_V2_Fix_DenominatorType_ID_ As Object,
                                ByVal RowName_ As String,
                                ByVal IsCalculateForMinWorkingTime_ As Boolean,
                                ByVal Coefficient_ As Decimal,
                                ByVal FixNumber_ As Decimal,
                                ByVal Denominator_ As Object,
                                ByVal IsTax_ As Boolean,
                                ByVal IsInsurance_ As Boolean,
                                ByVal SortIndex_ As Decimal,
                                ByVal RowDesc_ As String,
                                ByVal UniqueIdentifierValue_ As String
                                    ) As Boolean
            ' Stays False unless ExecuteNonQuery completes. The catch blocks below do not rethrow,
            ' so callers must check the return value and read PublicVariables.Err_ for the reason.
            Insert_ = False

            ' Declared before Try so the Finally block always has a command object to dispose.
            Dim cmd As New SqlClient.SqlCommand

            Try

                ' -1 is the caller's way of saying "none". The Object parameter is replaced by
                ' DBNull.Value so the column is written as NULL. For example, passing -1 for both
                ' lookup ids and for Denominator_ stores three NULLs, while 0 is stored as 0.
                If PY_V2_Fix_CalculateForMinBase_ID_ = -1 Then
                    PY_V2_Fix_CalculateForMinBase_ID_ = DBNull.Value
                End If

                If PY_V2_Fix_DenominatorType_ID_ = -1 Then
                    PY_V2_Fix_DenominatorType_ID_ = DBNull.Value
                End If

                If Denominator_ = -1 Then
                    Denominator_ = DBNull.Value
                End If

                '------------------------------------------------------------------------------
                Dim GN_Company_ID_ As Integer = PublicVariables.CurrentCompanyInfo_.RowID
                ' Company and inserting user come from session state in PublicVariables, not from
                ' parameters, so the new row is tied to the signed-in company and user. Date and
                ' time are text from strFarsiDate and MyFormatTime.
                Dim InsertedBy_ As Integer = PublicVariables.CurrentUserInfo_.RowID
                Dim FDateInsert_ As String = welmeviaLibrary.FarsiDate.strFarsiDate
                Dim FTimeInsert_ As String = welmeviaLibrary.Common.Common.MyFormatTime
                '------------------------------------------------------------------------------

                Dim FieldNames() As Object = {GN_Company_ID,
                                              PY_V2_Fix_ItemType_ID,
                                              PY_V2_Fix_ItemType2_ID,
                                              RowName,
                                              PY_V2_Fix_CalculateForMinBase_ID,
                                              PY_V2_Fix_DenominatorType_ID,
                                              IsCalculateForMinWorkingTime,
                                              Coefficient,
                                              FixNumber,
                                              Denominator,
                                              IsTax,
                                              IsInsurance,
                                              SortIndex,
                                              RowDesc,
                                              UniqueIdentifierValue,
                                              InsertedBy,
                                              FDateInsert,
                                              FTimeInsert}

                ' FieldNames and FieldValues pair up by position, not by the order of the method's
                ' parameters: RowName is fourth here but is the fifth argument. Add or move a
                ' column in both arrays together, or values land in the wrong columns. RowID,
                ' IsActive, the update audit columns, the server datetimes and RowUpdateVersion
                ' are not listed, so the insert leaves them to the table.
                Dim FieldValues() As Object = {GN_Company_ID_,
                                               PY_V2_Fix_ItemType_ID_,
                                               PY_V2_Fix_ItemType2_ID_,
                                               RowName_,
                                               PY_V2_Fix_CalculateForMinBase_ID_,
                                               PY_V2_Fix_DenominatorType_ID_,
                                               IsCalculateForMinWorkingTime_,
                                               Coefficient_,
                                               FixNumber_,
                                               Denominator_,
                                               IsTax_,
                                               IsInsurance_,
                                               SortIndex_,
                                               RowDesc_,
                                               UniqueIdentifierValue_,
                                               InsertedBy_,
                                               FDateInsert_,
                                               FTimeInsert_}

                ' The builder returns a command carrying the INSERT for the paired names and
                ' values. The connection and transaction are attached only after it returns.
                cmd = welmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Insert_Command(TableName_, FieldNames, FieldValues)
                cmd.Connection = Connection_
                ' Joins the caller's transaction. A later rollback by the caller undoes the row
                ' even though this method already returned True.
                cmd.Transaction = Transaction_
                cmd.ExecuteNonQuery()

                ' True means the statement ran without an exception. The affected-row count is not
                ' checked.
                Insert_ = True

            Catch SQL_Exp As SqlClient.SqlException
                ' SqlException path: records the server message and a composite ErrNumber made of
                ' the VB Err.Number and SqlException.ErrorCode joined by "/".
                PublicVariables.Err_.ErrDesc = SQL_Exp.Message
                PublicVariables.Err_.ErrNumber = Err.Number & "/" & SQL_Exp.ErrorCode
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Insert_"
            Catch Exp As Exception
                ' Any other exception takes both text and number from the VB Err object. Nothing
                ' is rethrown in either path.
                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = Err.Number
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Insert_"
            Finally
                ' Disposes whichever command cmd refers to at this point, which is the builder's
                ' command once that call has succeeded.
                cmd.Dispose()
            End Try
        End Function

#End Region

        '******************************************************************************
#Region "Update"
        '******************************************************************************

        Public Function Update_(ByVal RowID_ As Long,
                                ByVal PY_V2_Fix_ItemType_ID_ As Integer,
                                ByVal PY_V2_Fix_ItemType2_ID_ As Integer,
                                ByVal PY_V2_Fix_CalculateForMinBase_ID_ As Object,
                                ByVal PY_V2_Fix_DenominatorType_ID_ As Object,
                                ByVal RowName_ As String,
                                ByVal IsCalculateForMinWorkingTime_ As Boolean,
                                ByVal Coefficient_ As Decimal,
                                ByVal FixNumber_ As Decimal,
                                ByVal Denominator_ As Object,
                                ByVal IsTax_ As Boolean,
                                ByVal IsInsurance_ As Boolean,
                                ByVal SortIndex_ As Decimal,
                                ByVal RowDesc_ As String,
                                ByVal IsActive_ As Boolean
                                    ) As Boolean
            ' Same contract as Insert_: False plus details in PublicVariables.Err_ on any
            ' exception, and no rethrow.
            Update_ = False

            Dim cmd As New SqlClient.SqlCommand

            Try

                ' Same -1 to NULL mapping as Insert_. This lets an update clear a lookup id or
                ' Denominator by passing -1.
                If PY_V2_Fix_CalculateForMinBase_ID_ = -1 Then
                    PY_V2_Fix_CalculateForMinBase_ID_ = DBNull.Value
                End If

                If PY_V2_Fix_DenominatorType_ID_ = -1 Then
                    PY_V2_Fix_DenominatorType_ID_ = DBNull.Value
                End If

                If Denominator_ = -1 Then
                    Denominator_ = DBNull.Value
                End If

                '------------------------------------------------------------------------------
                Dim UpdatedBy_ As Integer = PublicVariables.CurrentUserInfo_.RowID
                Dim FDateUpdate_ As String = welmeviaLibrary.FarsiDate.strFarsiDate
                Dim FTimeUpdate_ As String = welmeviaLibrary.Common.Common.MyFormatTime
                ' Unlike every other value in the list, these two are strings of SQL, GETDATE()
                ' and RowUpdateVersion + 1, tagged with the <<Sql_Keyword>> marker. They are
                ' handed to the builder alongside the plain values and pair with the last two
                ' names.
                Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
                Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "
                '------------------------------------------------------------------------------

                Dim FieldNames() As Object = {PY_V2_Fix_ItemType_ID,
                                              PY_V2_Fix_ItemType2_ID,
                                              RowName,
                                              PY_V2_Fix_CalculateForMinBase_ID,
                                              PY_V2_Fix_DenominatorType_ID,
                                              IsCalculateForMinWorkingTime,
                                              Coefficient,
                                              FixNumber,
                                              Denominator,
                                              IsTax,
                                              IsInsurance,
                                              SortIndex,
                                              IsActive,
                                              RowDesc,
                                              UpdatedBy,
                                              FDateUpdate,
                                              FTimeUpdate,
                                              UpdateServerDateTime,
                                              RowUpdateVersion}

                ' Pairs by position with FieldNames above. IsActive_ appears here but not in
                ' Insert_. GN_Company_ID, InsertedBy, the insert date and time and
                ' UniqueIdentifierValue are absent, so an update never moves a row to another
                ' company or changes who created it.
                Dim FieldValues() As Object = {PY_V2_Fix_ItemType_ID_,
                                               PY_V2_Fix_ItemType2_ID_,
                                               RowName_,
                                               PY_V2_Fix_CalculateForMinBase_ID_,
                                               PY_V2_Fix_DenominatorType_ID_,
                                               IsCalculateForMinWorkingTime_,
                                               Coefficient_,
                                               FixNumber_,
                                               Denominator_,
                                               IsTax_,
                                               IsInsurance_,
                                               SortIndex_,
                                               IsActive_,
                                               RowDesc_,
                                               UpdatedBy_,
                                               FDateUpdate_,
                                               FTimeUpdate_,
                                               UpdateServerDateTime_,
                                               RowUpdateVersion_}

                ' The WHERE text names @RowID, which this method supplies right after the builder
                ' returns. The filter is the key alone, with no company or RowUpdateVersion check,
                ' so whichever row has that RowID is updated.
                cmd = welmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, FieldNames, FieldValues,
                                                                           "(" & RowID & " = @" & RowID & ")")
                cmd.Connection = Connection_
                cmd.Transaction = Transaction_
                ' Must be added before ExecuteNonQuery, or the statement fails because @RowID is
                ' undeclared and Update_ returns False.
                cmd.Parameters.AddWithValue("@" & RowID, RowID_)
                cmd.ExecuteNonQuery()

                ' Also True when no row has RowID_, because the affected-row count is ignored.
                Update_ = True

            Catch SQL_Exp As SqlClient.SqlException
                PublicVariables.Err_.ErrDesc = SQL_Exp.Message
                PublicVariables.Err_.ErrNumber = Err.Number & "/" & SQL_Exp.ErrorCode
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_"
            Catch Exp As Exception
                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = Err.Number
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_"
            Finally
                cmd.Dispose()
            End Try
        End Function

#End Region

        '******************************************************************************
#Region "Delete"
        '******************************************************************************

        Public Function Delete_(ByVal RowID_ As Long) As Boolean
            ' Same contract as the other writes: False plus details in Err_ on any exception.
            Delete_ = False

            Dim cmd As New SqlClient.SqlCommand

            Try
                ' RowID with the given key is the only name/value pair handed to
                ' Build_Delete_Command. No company filter is added here.
                Dim FieldNames() As Object = {RowID}
                Dim FieldValues() As Object = {RowID_}

                cmd = welmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Delete_Command(TableName_, FieldNames, FieldValues)
                cmd.Connection = Connection_
                cmd.Transaction = Transaction_
                ' Runs in the caller's transaction. A refusal by the server, such as a constraint
                ' violation, arrives as a SqlException and becomes False with the message in Err_.
                cmd.ExecuteNonQuery()

                ' Also True when nothing matched the key.
                Delete_ = True

            Catch SQL_Exp As SqlClient.SqlException
                PublicVariables.Err_.ErrDesc = SQL_Exp.Message
                PublicVariables.Err_.ErrNumber = Err.Number & "/" & SQL_Exp.ErrorCode
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Delete_"
            Catch Exp As Exception
                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = Err.Number
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Delete_"
            Finally
                cmd.Dispose()
            End Try
        End Function

#End Region

        '******************************************************************************
#Region "Select One"
        '******************************************************************************

        Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable
            ' Reads the full row on its own connection, outside the Transaction property. It also
            ' runs without the READ UNCOMMITTED prefix that the other reads use.
            Dim ds As New DataSet
            Dim da As New SqlClient.SqlDataAdapter
            Dim cn As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim cmd As New SqlClient.SqlCommand
            Try
                '------------------------------------------------------------------------------
                cn.Open()
                ' The WHERE text names @RowID, which is filled two lines below. Unlike Select_All,
                ' there is no company filter.
                cmd = welmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
                cmd.Connection = cn
                cmd.Parameters.AddWithValue("@RowID", RowID_)
                da.SelectCommand = cmd
                ' Fill adds one table. When no row matches, that table has the columns and zero
                ' rows, which is what CanEdit and CanDelete test.
                da.Fill(ds)

            Catch SQL_Exp As SqlClient.SqlException
                PublicVariables.Err_.ErrDesc = SQL_Exp.Message
                PublicVariables.Err_.ErrNumber = Err.Number & "/" & SQL_Exp.ErrorCode
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
                ' Unlike the write methods, the error is recorded and then rethrown, so callers,
                ' including CanEdit and CanDelete, receive the exception.
                Throw
            Catch Exp As Exception
                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = Err.Number
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
                Throw
            Finally
                ' Runs on both success and failure. The connection is closed only if Open
                ' succeeded.
                cmd.Dispose()
                da.Dispose()
                If cn.State = ConnectionState.Open Then
                    cn.Close()
                End If
            End Try

            ' Reached only after a successful Fill, because both catch blocks rethrow.
            Return ds.Tables(0)

        End Function

#End Region

        '******************************************************************************
#Region "Select All"
        '******************************************************************************

        Public Function Select_All(ByVal IsActive_ As ERP_Common.Enums.IsActive,
                                   ByVal PY_V2_Fix_ItemType_ID_ As Integer,
                                   ByVal Where_ As String,
                                   ByVal SortFileds_ As String) As DataTable
            ' Builds a two-level query. The inner SELECT returns every item column plus captions
            ' from four lookup tables and two user names, filtered by company, optional item type
            ' and IsActive. An outer SELECT over it, aliased Q, applies the caller's Where_ and
            ' SortFileds_. Because those act on Q, they can use the caption columns by their _N
            ' aliases.
            Dim ds As New DataSet
            Dim da As New SqlClient.SqlDataAdapter
            Dim cn As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim cmd As New SqlClient.SqlCommand
            Try
                'ساختن شرط ان که چه سطری بخواند
                Dim AppendSql_IsActive As String = ""
                ' Any enum value other than these three leaves the filter empty, which reads the
                ' same as All.
                Select Case IsActive_
                    Case ERP_Common.Enums.IsActive.All
                        AppendSql_IsActive = ""
                    Case ERP_Common.Enums.IsActive.YesActivated    'فقط سطرهای فعال
                        AppendSql_IsActive = "and (A.IsActive=1)"
                    Case ERP_Common.Enums.IsActive.NotActivated    'فقط سطرهای غیر فعال
                        AppendSql_IsActive = "and (A.IsActive=0)"
                End Select

                '========================================================================================
                Dim StrSql_SELECT As String = ""
                StrSql_SELECT &= "SELECT A.*" & vbCrLf
                '----------------------------------------------------------------------------
                StrSql_SELECT &= ",FIT.Caption AS " & PY_V2_Fix_ItemType_ID & "_N" & vbCrLf
                StrSql_SELECT &= ",FIT2.Caption AS " & PY_V2_Fix_ItemType2_ID & "_N" & vbCrLf
                StrSql_SELECT &= ",FCFMB.Caption AS " & PY_V2_Fix_CalculateForMinBase_ID & "_N" & vbCrLf
                StrSql_SELECT &= ",FDT.Caption AS " & PY_V2_Fix_DenominatorType_ID & "_N" & vbCrLf
                '----------------------------------------------------------------------------
                StrSql_SELECT &= ",U1.RowName AS " & InsertedBy & "_N" & vbCrLf
                StrSql_SELECT &= ",U2.RowName AS " & UpdatedBy & "_N" & vbCrLf
                StrSql_SELECT &= "FROM " & TableName_ & " A " & vbCrLf
                '----------------------------------------------------------------------------
                StrSql_SELECT &= "LEFT JOIN PY_V2_Fix_ItemType FIT ON A.PY_V2_Fix_ItemType_ID = FIT.RowID" & vbCrLf
                StrSql_SELECT &= "LEFT JOIN PY_V2_Fix_ItemType2 FIT2 ON A.PY_V2_Fix_ItemType2_ID = FIT2.RowID" & vbCrLf
                StrSql_SELECT &= "LEFT JOIN PY_V2_Fix_CalculateForMinBase FCFMB ON A.PY_V2_Fix_CalculateForMinBase_ID = FCFMB.RowID" & vbCrLf
                StrSql_SELECT &= "LEFT JOIN PY_V2_Fix_DenominatorType FDT ON A.PY_V2_Fix_DenominatorType_ID = FDT.RowID" & vbCrLf
                StrSql_SELECT &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
                StrSql_SELECT &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
                '----------------------------------------------------------------------------
                StrSql_SELECT &= "WHERE (1=1)" & vbCrLf
                ' The company filter always applies, using the session's company rather than a
                ' parameter of this method.
                StrSql_SELECT &= "AND (A." & GN_Company_ID & " = @" & GN_Company_ID & ")" & vbCrLf
                ' -1 means all item types, so the condition is left out. The matching parameter is
                ' still added below, where SQL Server ignores it as unused.
                If PY_V2_Fix_ItemType_ID_ <> -1 Then
                    StrSql_SELECT &= "AND (A." & PY_V2_Fix_ItemType_ID & " = @" & PY_V2_Fix_ItemType_ID & ")" & vbCrLf
                End If
                '----------------------------------------------------------------------------
                StrSql_SELECT &= AppendSql_IsActive & vbCrLf
                '========================================================================================
                Dim StrSql_Main As String = ""
                ' Reads under READ UNCOMMITTED, so the list can include rows that another
                ' connection has written but not yet committed, including through the open
                ' Transaction property.
                StrSql_Main &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                StrSql_Main &= "SELECT * FROM " & vbCrLf
                StrSql_Main &= "(" & StrSql_SELECT & ")Q" & vbCrLf
                StrSql_Main &= "WHERE (1=1) " & vbCrLf
                ' Where_ is appended as raw SQL after WHERE (1=1). It must be empty or start with
                ' a connective, for example "AND (RowName LIKE N'%a%')", and may refer to any
                ' column of Q.
                StrSql_Main &= Where_ & vbCrLf
                ' SortFileds_ is trimmed only for this empty test and then used as given. An empty
                ' or blank value orders by SortIndex ascending. Passing Nothing throws here, and
                ' the catch rethrows it.
                If SortFileds_.Trim.Length > 0 Then
                    StrSql_Main &= "ORDER BY " & SortFileds_ & vbCrLf
                Else
                    StrSql_Main &= "ORDER BY " & SortIndex & " ASC" & vbCrLf
                End If
                '========================================================================================
                cn.Open()
                With cmd
                    .Connection = cn
                    .CommandType = CommandType.Text
                    .CommandText = StrSql_Main
                    With .Parameters
                        .AddWithValue("@" & GN_Company_ID, PublicVariables.CurrentCompanyInfo_.RowID)
                        .AddWithValue("@" & PY_V2_Fix_ItemType_ID, PY_V2_Fix_ItemType_ID_)
                    End With
                End With
                da.SelectCommand = cmd
                da.Fill(ds)
                '========================================================================================

            Catch SQL_Exp As SqlClient.SqlException
                PublicVariables.Err_.ErrDesc = SQL_Exp.Message
                PublicVariables.Err_.ErrNumber = Err.Number & "/" & SQL_Exp.ErrorCode
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_All"
                ' Rethrown like Select_By_RowID, so a malformed Where_ or SortFileds_ reaches the
                ' caller as a SqlException.
                Throw
            Catch Exp As Exception
                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = Err.Number
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_All"
                Throw
            Finally
                cmd.Dispose()
                da.Dispose()
                If cn.State = ConnectionState.Open Then
                    cn.Close()
                End If
            End Try

            ' Reached only after a successful Fill, because both catch blocks rethrow.
            Return ds.Tables(0)

        End Function

#End Region

        '******************************************************************************
#Region "Others"
        '******************************************************************************

        Public Function IsUnique_RowName(ByVal RowName_ As String, ByVal PY_V2_Fix_ItemType_ID_ As Integer, ByVal RowID_ As Long) As Boolean
            ' Starts False and the catch blocks do not rethrow, so a database error makes the name
            ' look taken rather than free.
            IsUnique_RowName = False

            Dim cn As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim cmd As New SqlClient.SqlCommand

            Try
                '========================================================================================
                Dim StrSql_Main As String = ""
                StrSql_Main &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                ' Counts other rows of the same company and item type whose RowName equals the
                ' name in any of three forms: as given, after GetFarsi and after GetArabic.
                StrSql_Main &= "SELECT COUNT(*) " & vbCrLf
                StrSql_Main &= "FROM " & TableName_ & " A" & vbCrLf
                StrSql_Main &= "WHERE (A." & GN_Company_ID & " = @" & GN_Company_ID & ")" & vbCrLf
                StrSql_Main &= "AND (A." & PY_V2_Fix_ItemType_ID & " = @" & PY_V2_Fix_ItemType_ID & ")" & vbCrLf
                StrSql_Main &= "AND ((A." & RowName & " = @RowName)" & vbCrLf
                StrSql_Main &= "OR (A." & RowName & " = @RowName_Farsi)" & vbCrLf
                StrSql_Main &= "OR (A." & RowName & " = @RowName_Arabic))" & vbCrLf
                ' Excludes the row being edited. For a new item, pass a RowID that no row has, so
                ' nothing is excluded. Example: editing row 7 while row 9 has the same name gives
                ' a count of 1 and False. If only row 7 has it, the count is 0 and the result is
                ' True.
                StrSql_Main &= "AND (A." & RowID & " <> @" & RowID & ")" & vbCrLf
                StrSql_Main &= "" & vbCrLf
                '========================================================================================

                cn.Open()
                With cmd
                    .Connection = cn
                    ' CommandTimeout is in seconds, so 2000 allows a little over half an hour.
                    .CommandTimeout = 2000
                    .CommandType = CommandType.Text
                    .CommandText = StrSql_Main

                    With .Parameters
                        .AddWithValue("@" & GN_Company_ID, PublicVariables.CurrentCompanyInfo_.RowID)
                        .AddWithValue("@RowName", RowName_)
                        ' Matching on RowName follows the column's collation, so case and accent
                        ' handling are decided by the database.
                        .AddWithValue("@RowName_Farsi", welmeviaLibrary.WelmeviaValidation.Validating.GetFarsi(RowName_))
                        .AddWithValue("@RowName_Arabic", welmeviaLibrary.WelmeviaValidation.Validating.GetArabic(RowName_))
                        .AddWithValue("@" & PY_V2_Fix_ItemType_ID, PY_V2_Fix_ItemType_ID_)
                        .AddWithValue("@" & RowID, RowID_)
                    End With

                    'SQL Execute
                    Dim scalar As Object
                    scalar = .ExecuteScalar
                    ' COUNT(*) without GROUP BY always returns one row, so scalar holds the count,
                    ' and only zero means the name is free.
                    If CLng(welmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(scalar, 0)) = 0 Then
                        ' Returning from inside the With still runs Finally, which closes the
                        ' connection.
                        Return True
                    Else
                        Return False
                    End If
                End With

            Catch SQL_Exp As SqlClient.SqlException
                PublicVariables.Err_.ErrDesc = SQL_Exp.Message
                PublicVariables.Err_.ErrNumber = Err.Number & "/" & SQL_Exp.ErrorCode
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "IsUnique_RowName"
            Catch Exp As Exception
                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = Err.Number
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "IsUnique_RowName"
            Finally
                cmd = Nothing
                ' Finally also runs after the Return statements above, so an opened connection is
                ' closed on every path.
                If cn.State = ConnectionState.Open Then
                    cn.Close()
                End If
            End Try
        End Function

        Public Function Get_RowName(ByVal RowID_ As Long) As String
            ' Starts as "" and the catches do not rethrow, so an error yields "". "" is also the
            ' fallback given to GetStringValue for when no row matches and ExecuteScalar returns
            ' Nothing.
            Get_RowName = ""

            Dim cn As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim cmd As New SqlClient.SqlCommand

            Try
                '========================================================================================
                Dim StrSql_Main As String = ""
                StrSql_Main &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                StrSql_Main &= "SELECT A.RowName " & vbCrLf
                StrSql_Main &= "FROM " & TableName_ & " A" & vbCrLf
                ' Keyed by RowID alone, with no company filter.
                StrSql_Main &= "WHERE (A." & RowID & " = @" & RowID & ")" & vbCrLf
                StrSql_Main &= "" & vbCrLf
                '========================================================================================

                cn.Open()
                With cmd
                    .Connection = cn
                    .CommandTimeout = 2000
                    .CommandType = CommandType.Text
                    .CommandText = StrSql_Main

                    With .Parameters
                        .AddWithValue("@" & RowID, RowID_)
                    End With

                    'SQL Execute
                    Return welmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(.ExecuteScalar, "")
                End With

            Catch SQL_Exp As SqlClient.SqlException
                PublicVariables.Err_.ErrDesc = SQL_Exp.Message
                PublicVariables.Err_.ErrNumber = Err.Number & "/" & SQL_Exp.ErrorCode
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_RowName"
            Catch Exp As Exception
                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = Err.Number
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_RowName"
            Finally
                cmd = Nothing
                If cn.State = ConnectionState.Open Then
                    cn.Close()
                End If
            End Try
        End Function

        ''' <summary>
        ''' Only checks that the row still exists, through Select_By_RowID. That call rethrows
        ''' database errors, and CanEdit does not catch them.
        ''' </summary>
        Public Function CanEdit(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
            CanEdit = False

            ' Clears earlier error state first, so afterwards Err_ holds only this check's result.
            PublicVariables.Err_.ClearErr()
            If Select_By_RowID(RowID_).Rows.Count = 0 Then
                ' Stores a fixed message in Err_.ErrDesc for the caller or for MsgErr.
                PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
            Else
                CanEdit = True
            End If

            ' With IsShowErrMsg_ False, the message stays in Err_.ErrDesc for the caller to use.
            If Not CanEdit And IsShowErrMsg_ Then
                PublicVariables.Err_.MsgErr()
            End If
        End Function

        ''' <summary>
        ''' Same existence check as CanEdit, with its own message. It does not look for other rows
        ''' that refer to this item.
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

#End Region

        '******************************************************************************
#Region "SortIndex"
        '******************************************************************************

        Public Function Update_SortIndex(ByVal RowID_ As Long,
                                         ByVal SortIndex_ As Decimal
                      ) As Boolean

            ' Changes only SortIndex for one RowID, inside the caller's transaction. The audit
            ' columns and RowUpdateVersion that Update_ sets are not touched.
            Update_SortIndex = False

            Dim cmd As New SqlClient.SqlCommand
            Try
                Dim FieldNames() As Object = {SortIndex}
                Dim FieldValues() As Object = {SortIndex_}

                ' Same key-only WHERE text and @RowID parameter as Update_.
                cmd = welmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, FieldNames, FieldValues,
                                                                           "(" & RowID & " = @" & RowID & ")")
                cmd.Connection = Connection_
                cmd.Transaction = Transaction_
                cmd.Parameters.AddWithValue("@" & RowID, RowID_)
                cmd.ExecuteNonQuery()

                ' Also True when RowID_ matches nothing.
                Update_SortIndex = True

            Catch SQL_Exp As SqlClient.SqlException
                PublicVariables.Err_.ErrDesc = SQL_Exp.Message
                PublicVariables.Err_.ErrNumber = Err.Number & "/" & SQL_Exp.ErrorCode
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_SortIndex"
            Catch Exp As Exception
                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = Err.Number
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_SortIndex"
            Finally
                cmd.Dispose()
            End Try

        End Function

        '******************************************************************************

        Public Function Select_RowIDsFor_RenumberSortIndex(ByVal IsActive_ As ERP_Common.Enums.IsActive,
                                                           ByVal Where_ As String,
                                                           ByVal SortFileds_ As String) As DataTable
            ' Returns only RowID and SortIndex for the company's items, filtered by the IsActive
            ' enum and the caller's Where_, in the requested order. These are the two values
            ' Update_SortIndex takes. Unlike Select_All, there is no item-type filter, so the
            ' result spans every item type of the company.
            Dim ds As New DataSet
            Dim da As New SqlClient.SqlDataAdapter
            Dim cn As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim cmd As New SqlClient.SqlCommand
            Try
                'ساختن شرط ان که چه سطری بخواند
                Dim AppendSql_IsActive As String = ""
                Select Case IsActive_
                    Case ERP_Common.Enums.IsActive.All
                        AppendSql_IsActive = ""
                    Case ERP_Common.Enums.IsActive.YesActivated    'فقط سطرهای فعال
                        AppendSql_IsActive = "and (A.IsActive=1)"
                    Case ERP_Common.Enums.IsActive.NotActivated    'فقط سطرهای غیر فعال
                        AppendSql_IsActive = "and (A.IsActive=0)"
                End Select

                '========================================================================================
                Dim StrSql_SELECT As String = ""
                StrSql_SELECT &= "SELECT A.RowID, A.SortIndex " & vbCrLf
                '----------------------------------------------------------------------------
                StrSql_SELECT &= "FROM " & TableName_ & " A " & vbCrLf
                '----------------------------------------------------------------------------
                StrSql_SELECT &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
                StrSql_SELECT &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
                '------------------------------------------------------------------------------
                StrSql_SELECT &= "WHERE (1=1)" & vbCrLf
                StrSql_SELECT &= "AND (A." & GN_Company_ID & " = @" & GN_Company_ID & ")" & vbCrLf
                StrSql_SELECT &= AppendSql_IsActive & vbCrLf

                '========================================================================================
                Dim StrSql_Main As String = ""
                StrSql_Main &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                StrSql_Main &= "SELECT * FROM " & vbCrLf
                StrSql_Main &= "(" & StrSql_SELECT & ")Q" & vbCrLf
                StrSql_Main &= "WHERE (1=1) " & vbCrLf
                ' Same rule as Select_All: an empty value, or SQL beginning with a connective such
                ' as AND.
                StrSql_Main &= Where_ & vbCrLf
                If SortFileds_.Trim.Length > 0 Then
                    StrSql_Main &= "ORDER BY " & SortFileds_ & vbCrLf
                Else
                    ' Default ordering matches Select_All.
                    StrSql_Main &= "ORDER BY " & SortIndex & " ASC" & vbCrLf
                End If
                StrSql_Main &= "" & vbCrLf
                '========================================================================================
                cn.Open()
                With cmd
                    .Connection = cn
                    .CommandType = CommandType.Text
                    .CommandText = StrSql_Main
                    .Parameters.AddWithValue("@" & GN_Company_ID, PublicVariables.CurrentCompanyInfo_.RowID)
                End With
                da.SelectCommand = cmd
                da.Fill(ds)
                '========================================================================================

            Catch SQL_Exp As SqlClient.SqlException
                PublicVariables.Err_.ErrDesc = SQL_Exp.Message
                PublicVariables.Err_.ErrNumber = Err.Number & "/" & SQL_Exp.ErrorCode
                ' Errors are recorded under the routine name Select_RowIDs and then rethrown.
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_RowIDs"
                Throw
            Catch Exp As Exception
                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = Err.Number
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_RowIDs"
                Throw
            Finally
                cmd.Dispose()
                da.Dispose()
                If cn.State = ConnectionState.Open Then
                    cn.Close()
                End If
            End Try

            ' Reached only after a successful Fill, because both catch blocks rethrow.
            Return ds.Tables(0)

        End Function

        '******************************************************************************

        Public Function Get_New_SortIndex() As Decimal
            ' Starts at 1 and the catches do not rethrow, so a database error yields 1.
            Dim NewSortIndex As Long = 1

            Dim cn As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim cmd As New SqlClient.SqlCommand

            Try
                '========================================================================================
                Dim StrSql_Main As String = ""
                StrSql_Main &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                ' ISNULL makes a company with no items start at 1. Otherwise the result is the
                ' company-wide maximum plus one, across all item types. Example: stored values 1,
                ' 2 and 5 give 6.
                StrSql_Main &= "SELECT ISNULL(MAX(A." & SortIndex & "),0) + 1" & vbCrLf
                StrSql_Main &= "FROM " & TableName_ & " A" & vbCrLf
                StrSql_Main &= "WHERE (A." & GN_Company_ID & " = @" & GN_Company_ID & ")" & vbCrLf
                '----------------------------------------------------------------------------
                StrSql_Main &= "" & vbCrLf
                '========================================================================================

                cn.Open()
                With cmd
                    .Connection = cn
                    .CommandType = CommandType.Text
                    .CommandText = StrSql_Main

                    With .Parameters
                        .AddWithValue("@" & GN_Company_ID, PublicVariables.CurrentCompanyInfo_.RowID)
                    End With

                    'SQL Execute
                    NewSortIndex = CLng(welmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(.ExecuteScalar, 1))
                End With

            Catch SQL_Exp As SqlClient.SqlException
                PublicVariables.Err_.ErrDesc = SQL_Exp.Message
                PublicVariables.Err_.ErrNumber = Err.Number & "/" & SQL_Exp.ErrorCode
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_New_SortIndex"
            Catch Exp As Exception
                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = Err.Number
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_New_SortIndex"
            Finally
                cmd = Nothing
                If cn.State = ConnectionState.Open Then
                    cn.Close()
                End If
            End Try

            ' The value passed through CLng, which rounds half to even, so a fractional maximum
            ' becomes whole. A maximum of 2.5 gives 3.5, read as 4. A maximum of 4.6 gives 5.6,
            ' read as 6.
            Return NewSortIndex

        End Function

        '******************************************************************************

        Public Function Get_SortIndex(ByVal RowID_ As Long) As Decimal
            ' Starts at -1 and the catches do not rethrow, so -1 signals an error. -1 is also the
            ' fallback given to GetNumericValue for when no row matches.
            Get_SortIndex = -1

            Dim cn As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim cmd As New SqlClient.SqlCommand
            Try
                '========================================================================================
                Dim StrSql_Main As String = ""
                StrSql_Main &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                StrSql_Main &= "SELECT A." & SortIndex & " " & vbCrLf
                StrSql_Main &= "FROM " & TableName_ & " A" & vbCrLf
                ' Keyed by RowID alone, with no company filter.
                StrSql_Main &= "WHERE (A." & RowID & " = @" & RowID & ")" & vbCrLf
                StrSql_Main &= "" & vbCrLf
                '========================================================================================

                cn.Open()
                With cmd
                    .Connection = cn
                    .CommandTimeout = 2000
                    .CommandType = CommandType.Text
                    .CommandText = StrSql_Main

                    With .Parameters
                        .AddWithValue("@" & RowID, RowID_)
                    End With

                    'SQL Execute
                    Return welmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(.ExecuteScalar, -1)
                End With

            Catch SQL_Exp As SqlClient.SqlException
                PublicVariables.Err_.ErrDesc = SQL_Exp.Message
                PublicVariables.Err_.ErrNumber = Err.Number & "/" & SQL_Exp.ErrorCode
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_SortIndex"
            Catch Exp As Exception
                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = Err.Number
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_SortIndex"
            Finally
                ' Finally also runs after the Return above, so the connection is closed whether
                ' the value was returned or an error was recorded.
                cmd = Nothing
                If cn.State = ConnectionState.Open Then
                    cn.Close()
                End If
            End Try

        End Function

#End Region

    End Class


End Namespace
