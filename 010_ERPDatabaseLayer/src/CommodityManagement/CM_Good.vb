Imports System.Data.SqlClient
Imports ERP_Common
Imports WelmeviaLibrary
Imports WelmeviaLibrary.WelmeviaValidation
Imports WelmeviaLibrary.WelmeviaValidation.Validating
Imports ERP_Common.Enums
Imports WelmeviaLibrary.WelmeviaSQL.SQL_Builder
Imports ERP_Common.PublicVariables

Namespace CommodityManagement
''' <summary>
''' Data access for the CM_Good table. Insert_, Update_ and Delete_ run on the connection and
''' transaction the caller hands in, so they join the caller's unit of work. Every select, existence
''' and lookup method instead opens its own connection from ERP_Common.PublicVariables.CnString and
''' closes it before returning. Failures are recorded in Err_ and, except in Select_By_RowID,
''' swallowed, so callers learn of an error only through the Boolean or fallback result and Err_.
''' </summary>
Public Class CM_Good

    ''' <summary>
    ''' Prefix for the routine name written to Err_.ErrRutine. Each method appends its own name, for
    ''' example giving "ERP_DatabaseLayer.CommodityManagement.CM_Good.Insert_".
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.CommodityManagement.CM_Good."
    ''' <summary>
    ''' Table name passed to the SQL builders. The hand-written queries below spell CM_Good out
    ''' themselves, so renaming the table means changing both.
    ''' </summary>
    Public Const TableName_ As String = "CM_Good"

    ''' <summary>
    ''' Column name constants. Insert_, Update_ and Delete_ pass them to the builders as field
    ''' names, so each must equal the real column name exactly.
    ''' </summary>
    Public Const RowID As String = "RowID"
    Public Const GN_Company_ID As String = "GN_Company_ID"
    Public Const CM_GoodCategory_ID As String = "CM_GoodCategory_ID"
    Public Const CM_MeasureUnit_ID_Main As String = "CM_MeasureUnit_ID_Main"
    Public Const CM_MeasureUnit_ID_Default As String = "CM_MeasureUnit_ID_Default"
    Public Const CM_Fix_GoodType1_ID As String = "CM_Fix_GoodType1_ID"
    Public Const RowName As String = "RowName"
    Public Const RowNameEN As String = "RowNameEN"
    Public Const RowNameAlias As String = "RowNameAlias"
    Public Const CanPurchase As String = "CanPurchase"
    Public Const CanSale As String = "CanSale"
    Public Const AC_AccountFloat_ID As String = "AC_AccountFloat_ID"
    Public Const CM_GoodGroup_ID As String = "CM_GoodGroup_ID"
    Public Const CM_Fix_InventoryValuationMethod_ID As String = "CM_Fix_InventoryValuationMethod_ID"
    Public Const CodeInTaxSystem As String = "CodeInTaxSystem"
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

#Region "Constructor"
    ' ----------------------------------------
    Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
        ' Keeps the caller's transaction and connection for the write methods. The class never
        ' opens, closes, commits or rolls them back; that stays with the caller. If the connection
        ' has a pending local transaction, ADO.NET rejects a command whose Transaction is not that
        ' transaction, so the two arguments must belong together.
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub

    ''' <summary>
    ''' Leaves Connection and Transaction as Nothing. The read methods work without them. A write,
    ''' though, fails when its command runs; the exception is caught and the method returns False.
    ''' </summary>
    Public Sub New()

    End Sub
#End Region

#Region "Transaction_"
    ' ----------------------------------------
    Private Transaction_ As SqlTransaction
    ''' <summary>
    ''' Can be set after construction. The field is read each time a write method runs, so a new
    ''' value takes effect on the next call.
    ''' </summary>
    Public Property Transaction() As SqlTransaction
        Get
            Return Transaction_
        End Get
        Set(ByVal Value As SqlTransaction)
            Transaction_ = Value
        End Set
    End Property
#End Region

#Region "Connection_"
    ' ----------------------------------------
    Private Connection_ As SqlConnection
    ''' <summary>
    ''' Same rules as Transaction: read when a write method runs, and never opened or closed by this
    ''' class.
    ''' </summary>
    Public Property Connection() As SqlConnection
        Get
            Return Connection_
        End Get
        Set(ByVal Value As SqlConnection)
            Connection_ = Value
        End Set
    End Property
#End Region

#Region "CRUD"

    ' ------------- Insert Method Code Gen 
    Public Function Insert_(ByVal RowName_ As String _
    , ByVal RowNameEN_ As String _
    , ByVal RowNameAlias_ As String _
    , ByVal CM_GoodCategory_ID_ As Object _
    , ByVal CM_MeasureUnit_ID_Main_ As Object _
    , ByVal CM_MeasureUnit_ID_Default_ As Object _
    , ByVal CM_Fix_GoodType1_ID_ As Integer _
    , ByVal CanPurchase_ As Boolean _
    , ByVal CanSale_ As Boolean _
    , ByVal AC_AccountFloat_ID_ As Object _
    , ByVal CM_GoodGroup_ID_ As Object _
    , ByVal CM_Fix_InventoryValuationMethod_ID_ As Object _
    , ByVal RowDesc_ As String _
    , ByVal CodeInTaxSystem_ As String _
    , ByVal UniqueIdentifierValue_ As String _
    ) As Boolean
        ' Inserts one good for the current company and user. Optional foreign keys arrive as
        ' Object, with -1 meaning none; CM_Fix_GoodType1_ID_ is a plain Integer and is stored as
        ' given. Returns True once the command runs without an exception, since the affected-row
        ' count is not read. On failure it returns False and leaves the details in Err_.
        Dim Ret As Boolean = False

        ' Placeholder only: Build_Insert_Command returns the command that is actually executed,
        ' replacing this one.
        Dim cmd As New SqlCommand

        Try

            ' The -1 sentinel becomes DBNull.Value so the column is stored as NULL rather than -1.
            ' The same mapping is repeated for each optional reference below; any other value, 0
            ' included, is written as is.
            If CM_GoodCategory_ID_ = -1 Then
                CM_GoodCategory_ID_ = DBNull.Value
            End If

            If CM_MeasureUnit_ID_Main_ = -1 Then
                CM_MeasureUnit_ID_Main_ = DBNull.Value
            End If

            If CM_MeasureUnit_ID_Default_ = -1 Then
                CM_MeasureUnit_ID_Default_ = DBNull.Value
            End If

            If AC_AccountFloat_ID_ = -1 Then
                AC_AccountFloat_ID_ = DBNull.Value
            End If

            If CM_GoodGroup_ID_ = -1 Then
                CM_GoodGroup_ID_ = DBNull.Value
            End If

            If CM_Fix_InventoryValuationMethod_ID_ = -1 Then
                CM_Fix_InventoryValuationMethod_ID_ = DBNull.Value
            End If

            ' در زمان اینسرت لازم است از کد زیر استفاده شود
            Dim CurrentCompanyInfo_RowID_ As Integer = ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID
            ' Company, user, date string from FarsiDate.strFarsiDate and formatted time are all
            ' taken at call time from shared state and the library. The caller cannot supply them,
            ' so each row is stamped with the current company and user.
            Dim CurrentUserInfo_RowID_ As Integer = ERP_Common.PublicVariables.CurrentUserInfo_.RowID
            Dim FDateInsert_ As String = WelmeviaLibrary.FarsiDate.strFarsiDate
            Dim FTimeInsert_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()

            ' Names and values pair by position, not by parameter order. Index 4 is
            ' CM_GoodCategory_ID with CM_GoodCategory_ID_, and index 11 is
            ' CM_MeasureUnit_ID_Default with its value; both arrays hold 19 entries. Adding or
            ' moving a column means editing the same index in both arrays.
            Dim FieldNames_ As Object() = {GN_Company_ID, RowName, RowNameEN, RowNameAlias, CM_GoodCategory_ID, CM_MeasureUnit_ID_Main, CanPurchase, CanSale, AC_AccountFloat_ID, CM_GoodGroup_ID, CM_Fix_InventoryValuationMethod_ID, CM_MeasureUnit_ID_Default, CM_Fix_GoodType1_ID, RowDesc, UniqueIdentifierValue, CodeInTaxSystem, InsertedBy, FDateInsert, FTimeInsert}
            Dim FieldValues_ As Object() = {CurrentCompanyInfo_RowID_, RowName_, RowNameEN_, RowNameAlias_, CM_GoodCategory_ID_, CM_MeasureUnit_ID_Main_, CanPurchase_, CanSale_, AC_AccountFloat_ID_, CM_GoodGroup_ID_, CM_Fix_InventoryValuationMethod_ID_, CM_MeasureUnit_ID_Default_, CM_Fix_GoodType1_ID_, RowDesc_, UniqueIdentifierValue_, CodeInTaxSystem_, CurrentUserInfo_RowID_, FDateInsert_, FTimeInsert_}
            ' The builder returns a new command. Connection, transaction and timeout must be set
            ' on it afterwards, because anything set on the earlier instance is lost.
            cmd = Build_Insert_Command(TableName_, FieldNames_, FieldValues_)

            cmd.Connection = Connection_
            cmd.Transaction = Transaction_
            ' 300 seconds for writes; the read methods below use 2000.
            cmd.CommandTimeout = 300
            ' Runs inside the caller's transaction when one was given, so the row becomes
            ' permanent only when the caller commits.
            cmd.ExecuteNonQuery()
            ' Reached only when ExecuteNonQuery returned; any exception skips it and Ret stays
            ' False.
            Ret = True

        Catch ex_sqls As SqlClient.SqlException
            ' SQL errors keep the server message. The number joins the VB Err number and the
            ' exception's ErrorCode with a slash.
            Err_.ErrDesc = ex_sqls.Message
            Err_.ErrNumber = Err.Number & "/" & ex_sqls.ErrorCode
            Err_.ErrRutine = ClassFullName_ + "Insert_"
        Catch ex As Exception
            ' Other exceptions, such as a command run with no connection, are described through
            ' the VB Err object. No exception leaves this method.
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ + "Insert_"
        Finally
            ' Disposes the command the builder returned. The connection belongs to the caller and
            ' stays open.
            cmd.Dispose()
        End Try

        Return Ret
    End Function

    ' ------------- Update Method Code Gen 
    Public Function Update_(ByVal RowID_ As Long _
    , ByVal RowName_ As String _
    , ByVal RowNameEN_ As String _
    , ByVal RowNameAlias_ As String _
    , ByVal CM_GoodCategory_ID_ As Object _
    , ByVal CM_MeasureUnit_ID_Main_ As Object _
    , ByVal CM_MeasureUnit_ID_Default_ As Object _
    , ByVal CanPurchase_ As Boolean _
    , ByVal CanSale_ As Boolean _
    , ByVal AC_AccountFloat_ID_ As Object _
    , ByVal CM_GoodGroup_ID_ As Object _
    , ByVal CM_Fix_InventoryValuationMethod_ID_ As Object _
    , ByVal RowDesc_ As String _
    , ByVal CodeInTaxSystem_ As String _
    , ByVal IsActive_ As Boolean _
    ) As Boolean
        ' Rewrites every editable column of the good with RowID_, which is bound as a parameter
        ' rather than built into the text. GN_Company_ID, CM_Fix_GoodType1_ID,
        ' UniqueIdentifierValue and the insert stamps are not in the field list, so they keep
        ' their stored values. The -1 to NULL rule and the True-if-no-exception result are the
        ' same as in Insert_, so an ID that matches no row still returns True.
        Dim Ret As Boolean = False

        Dim cmd As New SqlCommand

        Try

            ' -1 maps to NULL exactly as in Insert_.
            If CM_GoodCategory_ID_ = -1 Then
                CM_GoodCategory_ID_ = DBNull.Value
            End If

            If CM_MeasureUnit_ID_Main_ = -1 Then
                CM_MeasureUnit_ID_Main_ = DBNull.Value
            End If

            If CM_MeasureUnit_ID_Default_ = -1 Then
                CM_MeasureUnit_ID_Default_ = DBNull.Value
            End If

            If AC_AccountFloat_ID_ = -1 Then
                AC_AccountFloat_ID_ = DBNull.Value
            End If

            If CM_GoodGroup_ID_ = -1 Then
                CM_GoodGroup_ID_ = DBNull.Value
            End If

            If CM_Fix_InventoryValuationMethod_ID_ = -1 Then
                CM_Fix_InventoryValuationMethod_ID_ = DBNull.Value
            End If


            ' در زمان آپدیت لازم است از کد زیر استفاده شود
            Dim CurrentUserInfo_RowID_ As Integer = ERP_Common.PublicVariables.CurrentUserInfo_.RowID
            ' Update stamps come from the current user and the library's date and time at the
            ' moment of the call.
            Dim FDateUpdate_ As String = WelmeviaLibrary.FarsiDate.strFarsiDate
            Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()
            ' The text after the "<<Sql_Keyword>>" marker is SQL, not data. UpdateServerDateTime
            ' gets the server's GETDATE(), and RowUpdateVersion is computed from its own stored
            ' value, so each successful update raises it by one (4 becomes 5).
            Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
            Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

            ' As in Insert_, names and values pair by index. Both arrays hold 19 entries, with
            ' IsActive at index 11 and the five update stamp columns at the end.
            Dim FieldNames_ As Object() = {RowName, RowNameEN, RowNameAlias, CM_GoodCategory_ID, CM_MeasureUnit_ID_Main, CanPurchase, CanSale, AC_AccountFloat_ID, CM_GoodGroup_ID, CM_Fix_InventoryValuationMethod_ID, CM_MeasureUnit_ID_Default, IsActive, RowDesc, CodeInTaxSystem, UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime, RowUpdateVersion}
            Dim FieldValues_ As Object() = {RowName_, RowNameEN_, RowNameAlias_, CM_GoodCategory_ID_, CM_MeasureUnit_ID_Main_, CanPurchase_, CanSale_, AC_AccountFloat_ID_, CM_GoodGroup_ID_, CM_Fix_InventoryValuationMethod_ID_, CM_MeasureUnit_ID_Default_, IsActive_, RowDesc_, CodeInTaxSystem_, CurrentUserInfo_RowID_, FDateUpdate_, FTimeUpdate_, UpdateServerDateTime_, RowUpdateVersion_}
            ' Uses the @RowID placeholder. Its value can be attached only after the builder has
            ' produced the command.
            Dim WhereClause As String = "(RowID = @RowID)"
            cmd = Build_Update_Command(TableName_, FieldNames_, FieldValues_, WhereClause)

            cmd.Connection = Connection_
            cmd.Transaction = Transaction_
            cmd.CommandTimeout = 300
            ' Must come after Build_Update_Command. Added earlier, it would sit on the discarded
            ' command and leave @RowID undefined.
            cmd.Parameters.AddWithValue("@RowID", RowID_)
            cmd.ExecuteNonQuery()
            Ret = True

        Catch ex_sqls As SqlClient.SqlException
            Err_.ErrDesc = ex_sqls.Message
            Err_.ErrNumber = Err.Number & "/" & ex_sqls.ErrorCode
            Err_.ErrRutine = ClassFullName_ + "Update_"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ + "Update_"
        Finally
            cmd.Dispose()
        End Try

        Return Ret
    End Function

    ' ------------- Delete Method Code Gen 
    Public Function Delete_(ByVal RowID_ As Long _
    ) As Boolean
        ' Deletes the good with RowID_ through the caller's connection and transaction, with no
        ' company check. True means no exception was raised, not that a row existed.
        Dim Ret As Boolean = False

        Dim cmd As New SqlCommand

        Try

            ' One-element arrays: the builder matches the RowID column to RowID_, so only rows
            ' whose RowID equals it are targeted.
            Dim FieldNames_ As Object() = {RowID}
            Dim FieldValues_ As Object() = {RowID_}
            cmd = Build_Delete_Command(TableName_, FieldNames_, FieldValues_)

            cmd.Connection = Connection_
            cmd.Transaction = Transaction_
            cmd.CommandTimeout = 300
            cmd.ExecuteNonQuery()
            Ret = True

        Catch ex_sqls As SqlClient.SqlException
            Err_.ErrDesc = ex_sqls.Message
            Err_.ErrNumber = Err.Number & "/" & ex_sqls.ErrorCode
            Err_.ErrRutine = ClassFullName_ + "Delete_"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ + "Delete_"
        Finally
            cmd.Dispose()
        End Try

        Return Ret
    End Function

    ' ------------- Select By RowID Method Code Gen 
    Public Function Select_By_RowID(ByVal RowID_ As Long _
    ) As DataTable

        ' Reads one good by RowID on a private connection, outside any transaction held by this
        ' instance. Unlike the other methods, it rethrows after recording the error.
        Dim ds As New DataSet
        Dim da As New SqlDataAdapter
        Dim cn As New SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim cmd As New SqlCommand

        Try
            cn.Open()
            ' SelectAll builder with a fixed filter. The parameter is added after the command is
            ' returned because the builder supplies a new command.
            cmd = Build_SelectAll_Command(TableName_, "RowID = @RowID")
            cmd.Connection = cn
            cmd.CommandTimeout = 2000
            cmd.Parameters.AddWithValue("@RowID", RowID_)
            da.SelectCommand = cmd
            ' Fill creates a table even when no row matches, so Tables(0) below exists, with zero
            ' rows, for an unknown RowID.
            da.Fill(ds)

        Catch ex_sqls As SqlClient.SqlException
            Err_.ErrDesc = ex_sqls.Message
            Err_.ErrNumber = Err.Number & "/" & ex_sqls.ErrorCode
            Err_.ErrRutine = ClassFullName_ + "Select_By_RowID"
            ' Rethrows so the caller sees the failure; the Finally block still disposes the
            ' objects and closes the connection first.
            Throw
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ + "Select_By_RowID"
            Throw
        Finally
            cmd.Dispose()
            da.Dispose()

            ' Closes only if Open succeeded; a failed Open leaves the connection closed already.
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
        End Try

        Return ds.Tables(0)
    End Function

#End Region

#Region "Select All"
    ''' <summary>
    ''' Values drive the good-type filter in Select_All. 0 adds no filter, 1 keeps rows with
    ''' CM_Fix_GoodType1_ID = 1, and 2 keeps rows with CM_Fix_GoodType1_ID = 2.
    ''' </summary>
    Public Enum FilterGoods As Integer
        نمایش_همه = 0
        فقط_کالا = 1
        فقط_مجموعه_کالا = 2
    End Enum
    ''' <summary>
    ''' Lists goods of the current company with lookup names, the barcode from the default coding
    ''' system, and optional filters. The fixed query is wrapped as derived table Q, so Where_ and
    ''' SortFileds_ must name Q's output columns, such as CM_GoodCategory_ID_N or Barcode, not the
    ''' join aliases. Errors are swallowed and yield an empty table. A Nothing Barcode_ or
    ''' SortFileds_ fails at Trim and ends the same way.
    ''' </summary>
    Public Function Select_All(ByVal FilterGoods_ As FilterGoods, ByVal Barcode_ As String, ByVal CM_GoodCategory_ID_ As Long, ByVal CanPurchase_ As BolThreeState, ByVal CanSale_ As BolThreeState, ByVal IsActive_ As Enums.IsActive, ByVal Where_ As String, ByVal SortFileds_ As String) As DataTable

        Dim ds As New DataSet
        Dim da As New SqlDataAdapter
        Dim cn As New SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim cmd As New SqlCommand

        Try

            ' Becomes part of the inner WHERE. All, or any unlisted value, adds nothing.
            Dim strIsActive As String = ""
            Select Case IsActive_
                Case Enums.IsActive.All
                    strIsActive = ""
                Case Enums.IsActive.Yes
                    strIsActive = "and (A.IsActive=1)"
                Case Enums.IsActive.No
                    strIsActive = "and (A.IsActive=0)"
            End Select

            ' Finds the company's default coding system first. If none is marked default, the
            ' variable stays NULL, the barcode join below matches no row, and Barcode is NULL in
            ' every row.
            Dim strDeclare As String = ""
            strDeclare &= "DECLARE @CM_CodingSystems_ID AS INT" & vbCrLf
            strDeclare &= "SELECT @CM_CodingSystems_ID = CS.RowID" & vbCrLf
            strDeclare &= "FROM CM_CodingSystems CS" & vbCrLf
            strDeclare &= "WHERE (CS.IsDefault = 1)" & vbCrLf
            strDeclare &= "AND (CS.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            strDeclare &= "" & vbCrLf

            ' Every join is LEFT, so goods missing any reference still appear, with NULL names.
            Dim strSelect As String = ""
            strSelect &= "SELECT A.*" & vbCrLf
            strSelect &= ",GCB.Barcode" & vbCrLf
            strSelect &= ",GC.FullRowCode AS CM_GoodCategory_ID_C" & vbCrLf
            strSelect &= ",GC.FullRowName AS CM_GoodCategory_ID_N" & vbCrLf
            strSelect &= ",MU1.RowName AS CM_MeasureUnit_ID_Main_N" & vbCrLf
            strSelect &= ",MU2.RowName AS CM_MeasureUnit_ID_Default_N" & vbCrLf
            strSelect &= ",FGT1.Caption AS CM_Fix_GoodType1_ID_N" & vbCrLf
            strSelect &= ",FIVM.Caption AS CM_Fix_InventoryValuationMethod_ID_N" & vbCrLf
            strSelect &= ",GG.RowName AS CM_GoodGroup_ID_N" & vbCrLf
            strSelect &= ",U1.RowName AS InsertedBy_N" & vbCrLf
            strSelect &= ",U2.RowName AS UpdatedBy_N" & vbCrLf
            strSelect &= "FROM CM_Good A " & vbCrLf
            strSelect &= "LEFT JOIN CM_GoodCategory GC ON A.CM_GoodCategory_ID = GC.RowID" & vbCrLf
            strSelect &= "LEFT JOIN CM_MeasureUnit MU1 ON A.CM_MeasureUnit_ID_Main = MU1.RowID" & vbCrLf
            strSelect &= "LEFT JOIN CM_MeasureUnit MU2 ON A.CM_MeasureUnit_ID_Default = MU2.RowID" & vbCrLf
            strSelect &= "LEFT JOIN CM_Fix_GoodType1 FGT1 ON A.CM_Fix_GoodType1_ID = FGT1.RowID" & vbCrLf
            ' A good with several codes in the default coding system appears once per code.
            strSelect &= "LEFT JOIN CM_GoodCodes GCB ON A.RowID = GCB.CM_Good_ID AND GCB.CM_CodingSystems_ID = @CM_CodingSystems_ID" & vbCrLf
            strSelect &= "LEFT JOIN CM_GoodGroup GG ON A.CM_GoodGroup_ID = GG.RowID" & vbCrLf
            strSelect &= "LEFT JOIN CM_Fix_InventoryValuationMethod FIVM ON A.CM_Fix_InventoryValuationMethod_ID = FIVM.RowID" & vbCrLf
            strSelect &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
            strSelect &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
            ' The company comes from the @GN_Company_ID parameter, which is bound below to the
            ' current company.
            strSelect &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf

            ' Yes and No each add a condition; any other value leaves CanPurchase unfiltered.
            ' CanSale below works the same way.
            If CanPurchase_ = BolThreeState.Yes Then
                strSelect &= "AND (A.CanPurchase = 1)" & vbCrLf
            ElseIf CanPurchase_ = BolThreeState.No Then
                strSelect &= "AND (A.CanPurchase = 0)" & vbCrLf
            End If

            If CanSale_ = BolThreeState.Yes Then
                strSelect &= "AND (A.CanSale = 1)" & vbCrLf
            ElseIf CanSale_ = BolThreeState.No Then
                strSelect &= "AND (A.CanSale = 0)" & vbCrLf
            End If

            ' The condition is added only for a non-blank barcode, but @Barcode is always bound
            ' below; the server ignores an unreferenced parameter. The match is exact and uses the
            ' raw Barcode_, not the trimmed text.
            If Barcode_.Trim() <> "" Then
                strSelect &= "AND (GCB.Barcode = @Barcode)" & vbCrLf
            End If

            Select Case FilterGoods_
                Case FilterGoods.فقط_کالا
                    strSelect &= "AND (A.CM_Fix_GoodType1_ID = 1)" & vbCrLf
                Case FilterGoods.فقط_مجموعه_کالا
                    strSelect &= "AND (A.CM_Fix_GoodType1_ID = 2)" & vbCrLf
                Case FilterGoods.نمایش_همه

            End Select

            ' -1 disables the category filter. Otherwise the category's FullRowCode is looked up
            ' through CM_GoodCategory and used as a prefix.
            If CM_GoodCategory_ID_ <> -1 Then
                Dim mCM_GoodCategory As New CM_GoodCategory
                Dim Dt_CM_GoodCategory As DataTable = mCM_GoodCategory.Select_By_RowID(CM_GoodCategory_ID_)
                Dim strCM_GoodCategory_FullRowCode As String = ""
                If Dt_CM_GoodCategory.Rows.Count > 0 Then
                    strCM_GoodCategory_FullRowCode = GetStringValue(Dt_CM_GoodCategory.Rows(0)("FullRowCode"), "")
                End If

                ' The hyphen appended on both sides makes this a whole-segment prefix match. For a
                ' stored code 01-03, the pattern is "01-03-%". 01-03 gives "01-03-" and matches,
                ' 01-03-07 gives "01-03-07-" and matches, but 01-030 gives "01-030-" and does not.
                ' An unknown category ID leaves the code empty, so the pattern is "-%" and only
                ' goods whose category code is empty match. Goods with no category never match.
                strSelect &= "AND (GC.FullRowCode + '-' LIKE N'' + @CM_GoodCategory_FullRowCode + '-%')" & vbCrLf
                ' Added to cmd now. This command object is used as is below, so the parameter
                ' survives, unlike in the builder-based methods.
                cmd.Parameters.AddWithValue("@CM_GoodCategory_FullRowCode", strCM_GoodCategory_FullRowCode.Trim())
            End If

            ' The active filter is the last condition of the inner query.
            strSelect &= strIsActive & vbCrLf

            Dim strQuery As String = ""

            ' Reads do not wait on other transactions' locks and can see their uncommitted
            ' changes. Each read query in this class starts with the same setting.
            strQuery &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf

            strQuery &= strDeclare & vbCrLf
            strQuery &= "SELECT * FROM " & vbCrLf
            strQuery &= "(" & strSelect & ")Q" & vbCrLf
            ' (1=1) lets Where_ be appended as is; it must be empty or begin with AND.
            strQuery &= "WHERE (1=1) " & vbCrLf
            strQuery &= Where_ & vbCrLf
            ' ORDER BY is emitted only for a non-blank SortFileds_. The text is used as given and
            ' must name Q's columns.
            If SortFileds_.Trim.Length > 0 Then
                strQuery &= "ORDER BY " & SortFileds_ & vbCrLf
            End If
            strQuery &= "" & vbCrLf

            cn.Open()
            cmd.Connection = cn
            cmd.CommandTimeout = 2000
            cmd.CommandType = CommandType.Text
            cmd.CommandText = strQuery
            With cmd
                ' The same company value serves both the default coding system lookup and the
                ' company filter.
                .Parameters.AddWithValue("@GN_Company_ID", ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@Barcode", Barcode_)
            End With

            da.SelectCommand = cmd
            ' Fill produces one table from the single SELECT; the SET, DECLARE and variable
            ' assignment return no rows.
            da.Fill(ds)

        Catch ex_sqls As SqlClient.SqlException
            Err_.ErrDesc = ex_sqls.Message
            Err_.ErrNumber = Err.Number & "/" & ex_sqls.ErrorCode
            Err_.ErrRutine = ClassFullName_ + "Select_All"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ + "Select_All"
        Finally
            cmd.Dispose()
            da.Dispose()

            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
        End Try

        ' On error no table was filled, so an empty DataTable with no columns is returned. Callers
        ' must check Err_ to tell a failure from no matches.
        Return If(ds.Tables.Count > 0, ds.Tables(0), New DataTable)
    End Function
#End Region

#Region "IsUnique"

    '-------------IsUnique_RowName
    Public Function IsUnique_RowName(ByVal RowName_ As String, ByVal RowID_ As Long) As Boolean
        ' Returns True when no other good of the current company has this name in any of three
        ' forms: as given, as GetFarsi returns it, or as GetArabic returns it. RowID_ is excluded
        ' so a good being edited does not collide with itself; for a new good, pass an ID no row
        ' holds. On error it returns False, the same as for a duplicate.
        Dim Ret As Boolean = False
        Dim cn As New SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim cmd As New SqlCommand

        Try

            Dim strQuery As String = ""

            strQuery &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf

            strQuery &= "SELECT COUNT(*) " & vbCrLf
            strQuery &= "FROM CM_Good A" & vbCrLf
            strQuery &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            ' The three alternatives share one pair of parentheses, so the company and RowID
            ' conditions apply to all of them.
            strQuery &= "AND ((A.RowName = @RowName)" & vbCrLf
            strQuery &= "OR (A.RowName = @RowName_Farsi)" & vbCrLf
            strQuery &= "OR (A.RowName = @RowName_Arabic))" & vbCrLf
            strQuery &= "AND (A.RowID <> @RowID)" & vbCrLf
            strQuery &= "" & vbCrLf

            cn.Open()
            cmd.Connection = cn
            cmd.CommandTimeout = 2000
            cmd.CommandType = CommandType.Text
            cmd.CommandText = strQuery
            With cmd
                .Parameters.AddWithValue("@GN_Company_ID", ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@RowName", RowName_)
                .Parameters.AddWithValue("@RowName_Farsi", GetFarsi(RowName_))
                .Parameters.AddWithValue("@RowName_Arabic", GetArabic(RowName_))
                .Parameters.AddWithValue("@RowID", RowID_)
            End With

            ' The count falls back to 0 through GetNumericValue. Exactly zero matches means the
            ' name is unique.
            If Convert.ToInt64(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(cmd.ExecuteScalar, 0)) = 0 Then
                Ret = True
            Else
                Ret = False
            End If
        Catch ex_sqls As SqlClient.SqlException
            Err_.ErrDesc = ex_sqls.Message
            Err_.ErrNumber = Err.Number & "/" & ex_sqls.ErrorCode
            Err_.ErrRutine = ClassFullName_ + "IsUnique_RowName"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ + "IsUnique_RowName"
        Finally
            cmd = Nothing
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
        End Try

        Return Ret
    End Function

#End Region

#Region "IsExist_....."
    Public Function IsExist_MeasureConvert(ByVal CM_MeasureUnit_ID_Main_ As Long, ByVal CM_MeasureUnit_ID_Default_ As Long) As Boolean
        ' Returns True when at least one good of the current company already uses this main unit
        ' and default unit, in that order; goods with the units swapped do not count. Errors
        ' return False and are tagged only with "IsExist_".
        Dim Ret As Boolean = False
        Dim cn As New SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim cmd As New SqlCommand

        Try

            Dim strQuery As String = ""

            strQuery &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf

            strQuery &= "SELECT COUNT(*) " & vbCrLf
            strQuery &= "FROM CM_Good A" & vbCrLf
            strQuery &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            strQuery &= "AND (A.CM_MeasureUnit_ID_Main = @CM_MeasureUnit_ID_Main) " & vbCrLf
            strQuery &= "AND (A.CM_MeasureUnit_ID_Default = @CM_MeasureUnit_ID_Default) " & vbCrLf
            strQuery &= "" & vbCrLf

            cn.Open()
            cmd.Connection = cn
            cmd.CommandTimeout = 2000
            cmd.CommandType = CommandType.Text
            cmd.CommandText = strQuery
            With cmd
                .Parameters.AddWithValue("@GN_Company_ID", ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@CM_MeasureUnit_ID_Main", CM_MeasureUnit_ID_Main_)
                .Parameters.AddWithValue("@CM_MeasureUnit_ID_Default", CM_MeasureUnit_ID_Default_)
            End With

            ' Any count above zero, for example 3 goods, gives True.
            If Convert.ToInt64(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(cmd.ExecuteScalar, 0)) > 0 Then
                Ret = True
            Else
                Ret = False
            End If

        Catch ex_sqls As SqlClient.SqlException
            Err_.ErrDesc = ex_sqls.Message
            Err_.ErrNumber = Err.Number & "/" & ex_sqls.ErrorCode
            Err_.ErrRutine = ClassFullName_ + "IsExist_"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ + "IsExist_"
        Finally
            cmd = Nothing
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
        End Try

        Return Ret
    End Function
#End Region

#Region "Get_....."
    Public Function Get_CM_MeasureGroup_ID(ByVal RowID_ As Long) As Long
        ' Returns the measure group of the good's main unit, with -1 as both the starting value
        ' and the fallback given to GetNumericValue. The unit is joined LEFT, so a good without a
        ' main unit still yields a row. There is no company filter, so any RowID is read.
        Dim Ret As Long = -1
        Dim cn As New SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim cmd As New SqlCommand

        Try

            Dim strQuery As String = ""

            strQuery &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf

            strQuery &= "SELECT MU.CM_MeasureGroup_ID " & vbCrLf
            strQuery &= "FROM CM_Good A" & vbCrLf
            strQuery &= "LEFT JOIN CM_MeasureUnit MU ON A.CM_MeasureUnit_ID_Main = MU.RowID" & vbCrLf
            strQuery &= "WHERE (A.RowID = @RowID)" & vbCrLf
            strQuery &= "" & vbCrLf

            cn.Open()
            cmd.Connection = cn
            cmd.CommandTimeout = 2000
            cmd.CommandType = CommandType.Text
            cmd.CommandText = strQuery
            With cmd
                .Parameters.AddWithValue("@RowID", RowID_)
            End With

            ' Ret is assigned only on success, so an exception leaves it at -1.
            Ret = Convert.ToInt64(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(cmd.ExecuteScalar, -1))

        Catch ex_sqls As SqlClient.SqlException
            Err_.ErrDesc = ex_sqls.Message
            Err_.ErrNumber = Err.Number & "/" & ex_sqls.ErrorCode
            Err_.ErrRutine = ClassFullName_ + "Get_CM_MeasureGroup_ID"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ + "Get_CM_MeasureGroup_ID"
        Finally
            cmd = Nothing
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
        End Try

        Return Ret
    End Function
    Public Function Get_CM_MeasureUnit_ID_Main(ByVal RowID_ As Long) As Long
        ' Same pattern for the good's own main unit column. Its -1 start and fallback mirror the
        ' -1 that Insert_ and Update_ accept for no unit.
        Dim Ret As Long = -1
        Dim cn As New SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim cmd As New SqlCommand

        Try

            Dim strQuery As String = ""

            strQuery &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf

            strQuery &= "SELECT A.CM_MeasureUnit_ID_Main " & vbCrLf
            strQuery &= "FROM CM_Good A" & vbCrLf
            strQuery &= "WHERE (A.RowID = @RowID)" & vbCrLf
            strQuery &= "" & vbCrLf

            cn.Open()
            cmd.Connection = cn
            cmd.CommandTimeout = 2000
            cmd.CommandType = CommandType.Text
            cmd.CommandText = strQuery
            With cmd
                .Parameters.AddWithValue("@RowID", RowID_)
            End With

            Ret = Convert.ToInt64(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(cmd.ExecuteScalar, -1))

        Catch ex_sqls As SqlClient.SqlException
            Err_.ErrDesc = ex_sqls.Message
            Err_.ErrNumber = Err.Number & "/" & ex_sqls.ErrorCode
            Err_.ErrRutine = ClassFullName_ + "Get_CM_MeasureUnit_ID_Main"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ + "Get_CM_MeasureUnit_ID_Main"
        Finally
            cmd = Nothing
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
        End Try

        Return Ret
    End Function
    Public Function Get_CM_MeasureUnit_ID_Default(ByVal RowID_ As Long) As Long
        ' Same as above, for the default unit column.
        Dim Ret As Long = -1
        Dim cn As New SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim cmd As New SqlCommand

        Try

            Dim strQuery As String = ""

            strQuery &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf

            strQuery &= "SELECT A.CM_MeasureUnit_ID_Default " & vbCrLf
            strQuery &= "FROM CM_Good A" & vbCrLf
            strQuery &= "WHERE (A.RowID = @RowID)" & vbCrLf
            strQuery &= "" & vbCrLf

            cn.Open()
            cmd.Connection = cn
            cmd.CommandTimeout = 2000
            cmd.CommandType = CommandType.Text
            cmd.CommandText = strQuery
            With cmd
                .Parameters.AddWithValue("@RowID", RowID_)
            End With

            Ret = Convert.ToInt64(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(cmd.ExecuteScalar, -1))

        Catch ex_sqls As SqlClient.SqlException
            Err_.ErrDesc = ex_sqls.Message
            Err_.ErrNumber = Err.Number & "/" & ex_sqls.ErrorCode
            Err_.ErrRutine = ClassFullName_ + "Get_CM_MeasureUnit_ID_Default"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ + "Get_CM_MeasureUnit_ID_Default"
        Finally
            cmd = Nothing
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
        End Try

        Return Ret
    End Function
    Public Function Get_CM_MeasureUnit_ID_Main_N(ByVal RowID_ As Long) As String
        ' Returns the main unit's RowName, with "" as the starting value and the GetStringValue
        ' fallback; an error also gives "".
        Dim Ret As String = ""
        Dim cn As New SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim cmd As New SqlCommand

        Try

            Dim strQuery As String = ""

            strQuery &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf

            strQuery &= "SELECT MU.RowName " & vbCrLf
            strQuery &= "FROM CM_Good A" & vbCrLf
            strQuery &= "LEFT JOIN CM_MeasureUnit MU ON A.CM_MeasureUnit_ID_Main = MU.RowID" & vbCrLf
            strQuery &= "WHERE (A.RowID = @RowID)" & vbCrLf
            strQuery &= "" & vbCrLf

            cn.Open()
            cmd.Connection = cn
            cmd.CommandTimeout = 2000
            cmd.CommandType = CommandType.Text
            cmd.CommandText = strQuery
            With cmd
                .Parameters.AddWithValue("@RowID", RowID_)
            End With

            Ret = GetStringValue(cmd.ExecuteScalar, "")

        Catch ex_sqls As SqlClient.SqlException
            Err_.ErrDesc = ex_sqls.Message
            Err_.ErrNumber = Err.Number & "/" & ex_sqls.ErrorCode
            Err_.ErrRutine = ClassFullName_ + "Get_CM_MeasureUnit_ID_Main_N"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ + "Get_CM_MeasureUnit_ID_Main_N"
        Finally
            cmd = Nothing
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
        End Try

        Return Ret
    End Function
    Public Function Get_CM_Fix_GoodType1_ID(ByVal RowID_ As Long) As Long
        ' Reads the good-type ID that Select_All's filter compares with 1 and 2; -1 is the start
        ' value, the fallback and the result on error.
        Dim Ret As Long = -1
        Dim cn As New SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim cmd As New SqlCommand

        Try

            Dim strQuery As String = ""

            strQuery &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf

            strQuery &= "SELECT A.CM_Fix_GoodType1_ID " & vbCrLf
            strQuery &= "FROM CM_Good A" & vbCrLf
            strQuery &= "WHERE (A.RowID = @RowID)" & vbCrLf
            strQuery &= "" & vbCrLf

            cn.Open()
            cmd.Connection = cn
            cmd.CommandTimeout = 2000
            cmd.CommandType = CommandType.Text
            cmd.CommandText = strQuery
            With cmd
                .Parameters.AddWithValue("@RowID", RowID_)
            End With

            Ret = Convert.ToInt64(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(cmd.ExecuteScalar, -1))

        Catch ex_sqls As SqlClient.SqlException
            Err_.ErrDesc = ex_sqls.Message
            Err_.ErrNumber = Err.Number & "/" & ex_sqls.ErrorCode
            Err_.ErrRutine = ClassFullName_ + "Get_CM_Fix_GoodType1_ID"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ + "Get_CM_Fix_GoodType1_ID"
        Finally
            cmd = Nothing
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
        End Try

        Return Ret
    End Function
    Public Function Get_CM_GoodGroup_ID(ByVal RowID_ As Long) As Long
        ' Good group ID, with -1 as start and fallback, mirroring the -1 that Insert_ and Update_
        ' accept for no group.
        Dim Ret As Long = -1
        Dim cn As New SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim cmd As New SqlCommand

        Try

            Dim strQuery As String = ""

            strQuery &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf

            strQuery &= "SELECT A.CM_GoodGroup_ID " & vbCrLf
            strQuery &= "FROM CM_Good A" & vbCrLf
            strQuery &= "WHERE (A.RowID = @RowID)" & vbCrLf
            strQuery &= "" & vbCrLf

            cn.Open()
            cmd.Connection = cn
            cmd.CommandTimeout = 2000
            cmd.CommandType = CommandType.Text
            cmd.CommandText = strQuery
            With cmd
                .Parameters.AddWithValue("@RowID", RowID_)
            End With

            Ret = Convert.ToInt64(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(cmd.ExecuteScalar, -1))

        Catch ex_sqls As SqlClient.SqlException
            Err_.ErrDesc = ex_sqls.Message
            Err_.ErrNumber = Err.Number & "/" & ex_sqls.ErrorCode
            Err_.ErrRutine = ClassFullName_ + "Get_CM_GoodGroup_ID"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ + "Get_CM_GoodGroup_ID"
        Finally
            cmd = Nothing
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
        End Try

        Return Ret
    End Function
    Public Function Get_AC_AccountFloat_ID(ByVal RowID_ As Long) As Long
        ' Same pattern for AC_AccountFloat_ID, which Insert_ and Update_ also store as NULL when
        ' given -1.
        Dim Ret As Long = -1
        Dim cn As New SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim cmd As New SqlCommand

        Try

            Dim strQuery As String = ""

            strQuery &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf

            strQuery &= "SELECT A.AC_AccountFloat_ID " & vbCrLf
            strQuery &= "FROM CM_Good A" & vbCrLf
            strQuery &= "WHERE (A.RowID = @RowID)" & vbCrLf
            strQuery &= "" & vbCrLf

            cn.Open()
            cmd.Connection = cn
            cmd.CommandTimeout = 2000
            cmd.CommandType = CommandType.Text
            cmd.CommandText = strQuery
            With cmd
                .Parameters.AddWithValue("@RowID", RowID_)
            End With

            Ret = Convert.ToInt64(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(cmd.ExecuteScalar, -1))

        Catch ex_sqls As SqlClient.SqlException
            Err_.ErrDesc = ex_sqls.Message
            Err_.ErrNumber = Err.Number & "/" & ex_sqls.ErrorCode
            Err_.ErrRutine = ClassFullName_ + "Get_AC_AccountFloat_ID"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ + "Get_AC_AccountFloat_ID"
        Finally
            cmd = Nothing
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
        End Try

        Return Ret
    End Function
    Public Function Get_CM_Fix_InventoryValuationMethod_ID(ByVal RowID_ As Long) As Integer
        ' Unlike the other ID getters, this one returns Integer and converts with ToInt32. A value
        ' outside Int32 range raises OverflowException, which is caught and leaves -1.
        Dim Ret As Integer = -1
        Dim cn As New SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim cmd As New SqlCommand

        Try

            Dim strQuery As String = ""

            strQuery &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf

            strQuery &= "SELECT A.CM_Fix_InventoryValuationMethod_ID " & vbCrLf
            strQuery &= "FROM CM_Good A" & vbCrLf
            strQuery &= "WHERE (A.RowID = @RowID)" & vbCrLf
            strQuery &= "" & vbCrLf

            cn.Open()
            cmd.Connection = cn
            cmd.CommandTimeout = 2000
            cmd.CommandType = CommandType.Text
            cmd.CommandText = strQuery
            With cmd
                .Parameters.AddWithValue("@RowID", RowID_)
            End With

            Ret = Convert.ToInt32(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(cmd.ExecuteScalar, -1))

        Catch ex_sqls As SqlClient.SqlException
            Err_.ErrDesc = ex_sqls.Message
            Err_.ErrNumber = Err.Number & "/" & ex_sqls.ErrorCode
            Err_.ErrRutine = ClassFullName_ + "Get_CM_Fix_InventoryValuationMethod_ID"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ + "Get_CM_Fix_InventoryValuationMethod_ID"
        Finally
            cmd = Nothing
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
        End Try

        Return Ret
    End Function
#End Region

End Class
End Namespace
