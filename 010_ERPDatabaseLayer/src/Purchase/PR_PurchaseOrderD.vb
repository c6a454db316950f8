Imports ERP_Common.AppErrors
Imports ERP_Common.PublicVariables
Imports WelmeviaLibrary.WelmeviaSQL
Imports WelmeviaLibrary.WelmeviaValidation
Imports ERP_DatabaseLayer.General.Functions
Imports System.Data.SqlClient

Namespace Purchase
Public Class PR_PurchaseOrderD

    ''' <summary>
    ''' Prefix for the routine name written to Err_.ErrRutine; each catch block appends the method
    ''' name so a recorded error shows which member of this class failed.
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Purchase.PR_PurchaseOrderD."
#Region "Table & Columns"
    ''' <summary>
    ''' Table name passed to every SQL_Builder call here and used in the hand-written queries below.
    ''' </summary>
    Public Const TableName_ As String = "PR_PurchaseOrderD"

    Public Const [RowID] As String = "RowID"
    Public Const [GN_Company_ID] As String = "GN_Company_ID"
    Public Const [PR_PurchaseOrderH_ID] As String = "PR_PurchaseOrderH_ID"
    ''' <summary>
    ''' Self-reference to a parent detail row: component rows created by Insert_ and Update_ hold
    ''' their parent's RowID here, while top-level rows hold NULL, which is how Select_All tells
    ''' them apart.
    ''' </summary>
    Public Const [PR_PurchaseOrderD_ID] As String = "PR_PurchaseOrderD_ID"
    Public Const [CM_Good_ID] As String = "CM_Good_ID"
    Public Const [CM_GoodTechnicalNoH_ID] As String = "CM_GoodTechnicalNoH_ID"
    Public Const [CM_MeasureUnit_ID] As String = "CM_MeasureUnit_ID"
    Public Const [Quantity] As String = "Quantity"
    Public Const [FDateNeed] As String = "FDateNeed"
    Public Const [RowDesc] As String = "RowDesc"

    ''' <summary>
    ''' Written on every insert so the newly generated RowID can be found again with
    ''' Get_RowID_By_UniqueIdentifier, since Insert_2 does not return the new key.
    ''' </summary>
    Public Const [UniqueIdentifierValue] As String = "UniqueIdentifierValue"
#End Region

#Region " Build Connection & Transaction "
    'Variables
    Private Transaction_ As SqlTransaction
    ''' <summary>
    ''' Shared by the write methods (Insert_2, Update_2, Update_FDateNeed, Delete_3), so all of
    ''' their commands run in the caller's connection and transaction; the read methods ignore these
    ''' and open their own connection from CnString.
    ''' </summary>
    Private Connection_ As SqlConnection

    'Proporties
    Public Property Transaction() As System.Data.SqlClient.SqlTransaction
        Get
            Return Transaction_
        End Get
        Set(ByVal Value As System.Data.SqlClient.SqlTransaction)
            Transaction_ = Value
        End Set
    End Property
    Public Property Connection() As System.Data.SqlClient.SqlConnection
        Get
            Return Connection_
        End Get
        Set(ByVal Value As System.Data.SqlClient.SqlConnection)
            Connection_ = Value
        End Set
    End Property

    'Methods
    Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
        ' The caller keeps ownership of both objects; this class never opens, commits, rolls back
        ' or closes them.
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub
    ''' <summary>
    ''' Leaves Connection_ and Transaction_ as Nothing, so both properties must be set before any
    ''' write method is called; otherwise ExecuteNonQuery throws, the catch records it in Err_ and
    ''' the method returns False.
    ''' </summary>
    Public Sub New()
    End Sub

#End Region

    ''' <summary>
    ''' Inserts one detail row and, when the good is of type 2, one child row per entry in that
    ''' good's component list. It returns False on any failure, with the cause in Err_. Rows already
    ''' inserted before a failure are not removed here, so undoing them depends on the caller
    ''' rolling back Transaction_.
    ''' </summary>
    Public Function Insert_(ByVal PR_PurchaseOrderH_ID_ As Long, ByVal CM_Good_ID_ As Long, ByVal CM_GoodTechnicalNoH_ID_ As Object, ByVal CM_MeasureUnit_ID_ As Long, ByVal PR_PurchaseOrderD_ID_ As Object, ByVal Quantity_ As Decimal, ByVal RowDesc_ As String, ByVal UniqueIdentifierValue_ As String) As Boolean
        Insert_ = False
        Try

            ' The main row goes in first because its RowID is needed as the parent key of the
            ' component rows; callers pass -1 for PR_PurchaseOrderD_ID_ to make it a top-level
            ' row.
            If Not Insert_2(PR_PurchaseOrderH_ID_, CM_Good_ID_, CM_GoodTechnicalNoH_ID_, CM_MeasureUnit_ID_, PR_PurchaseOrderD_ID_, Quantity_, RowDesc_, UniqueIdentifierValue_) Then Exit Function
            ' Recovers the identity of the row just inserted through its unique identifier;
            ' ParenID_ then links every component row to it.
            Dim ParenID_ As Long = Get_RowID_By_UniqueIdentifier(TableName_, UniqueIdentifierValue_)
            Dim CM_Good_ As New ERP_DatabaseLayer.CommodityManagement.CM_Good
            ' Expansion happens only when the good's type id is exactly 2; any other value,
            ' including a lookup failure, inserts just the main row.
            If CM_Good_.Get_CM_Fix_GoodType1_ID(CM_Good_ID_) = 2 Then
                Dim CM_GoodComponents As New ERP_DatabaseLayer.CommodityManagement.CM_GoodComponents
                Dim CM_GoodComponents_DT As DataTable = CM_GoodComponents.Select_All(CM_Good_ID_, "")
                For I As Integer = 0 To CM_GoodComponents_DT.Rows.Count - 1
                    ' GetNumericValue falls back to -1 for missing values, but Insert_2 turns -1
                    ' into NULL only for the technical-number and parent columns, so a -1 good or
                    ' unit id would be written as a value.
                    Dim CM_Good_ID_Component As Long = CLng(Validating.GetNumericValue(CM_GoodComponents_DT.Rows(I).Item("CM_Good_ID_Component"), -1))
                    ' The column name constant of this table is reused to read the component
                    ' table, so that table must expose a column with the same name.
                    Dim CM_MeasureUnit_ID_Component As Long = CLng(Validating.GetNumericValue(CM_GoodComponents_DT.Rows(I).Item(CM_MeasureUnit_ID), -1))
                    Dim ComponentQuantity As Decimal = Validating.GetNumericValue(CM_GoodComponents_DT.Rows(I).Item("ComponentQuantity"), -1)
                    ' Each component row gets its own fresh identifier, because
                    ' UniqueIdentifierValue is how rows are located after insertion.
                    Dim NewUniqueIdentifierValue_ As String = Get_UniqueIdentifier.ToString
                    ' Component quantity scales with the ordered quantity: ordering 5 units of a
                    ' good whose component entry has ComponentQuantity 3 gives a child row with
                    ' Quantity 15.
                    Dim Quantity_Component_ As Decimal = Quantity_ * ComponentQuantity
                    ' Child rows get no technical number (-1 becomes NULL), an empty description
                    ' and ParenID_ as parent; the loop stops at the first failed insert.
                    If Not Insert_2(PR_PurchaseOrderH_ID_, CM_Good_ID_Component, (-1), CM_MeasureUnit_ID_Component, ParenID_, Quantity_Component_, "", NewUniqueIdentifierValue_) Then Exit Function
                Next
            End If

            Insert_ = True
        Catch sqlEX_ As SqlException
            With Err_
                .ErrDesc = sqlEX_.Message
                ' Combines the VB error number and the SqlException error code as "number/code" in
                ' one string.
                .ErrNumber = Err.Number & "/" & sqlEX_.ErrorCode
                .ErrRutine = ClassFullName_ & "Insert_"
            End With
        Catch Ex_ As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Insert_"
            End With
        End Try
    End Function
    ''' <summary>
    ''' Performs a single INSERT into this table on the shared connection and transaction, with the
    ''' company taken from the current session rather than from the arguments.
    ''' </summary>
    Private Function Insert_2(ByVal PR_PurchaseOrderH_ID_ As Long, ByVal CM_Good_ID_ As Long, ByVal CM_GoodTechnicalNoH_ID_ As Object, ByVal CM_MeasureUnit_ID_ As Long, ByVal PR_PurchaseOrderD_ID_ As Object, ByVal Quantity_ As Decimal, ByVal RowDesc_ As String, ByVal UniqueIdentifierValue_ As String) As Boolean
        Insert_2 = False
        Dim Sql_ As New SqlCommand

        Try

            ' -1 is the "none" sentinel for the two optional foreign keys; the parameters are
            ' typed Object so they can hold DBNull.Value and be stored as NULL.
            If CM_GoodTechnicalNoH_ID_ = (-1) Then CM_GoodTechnicalNoH_ID_ = DBNull.Value
            If PR_PurchaseOrderD_ID_ = (-1) Then PR_PurchaseOrderD_ID_ = DBNull.Value

            Dim GN_Company_ID_ As Integer = CurrentCompanyInfo_.RowID

            ' Columns_ and Values_ are passed as matching arrays, so each value must stay at the
            ' same index as its column when either array is changed.
            Dim Columns_() As Object = {GN_Company_ID, PR_PurchaseOrderH_ID, CM_Good_ID, CM_MeasureUnit_ID, Quantity, CM_GoodTechnicalNoH_ID, PR_PurchaseOrderD_ID, RowDesc, UniqueIdentifierValue}
            Dim Values_() As Object = {GN_Company_ID_, PR_PurchaseOrderH_ID_, CM_Good_ID_, CM_MeasureUnit_ID_, Quantity_, CM_GoodTechnicalNoH_ID_, PR_PurchaseOrderD_ID_, RowDesc_, UniqueIdentifierValue_}
            Sql_ = SQL_Builder.Build_Insert_Command(TableName_, Columns_, Values_)

            ' Connection and transaction are attached after the builder returns the command, so
            ' every insert joins the caller's transaction.
            Sql_.Connection = Connection_
            Sql_.Transaction = Transaction_
            Sql_.CommandTimeout = 300
            Sql_.ExecuteNonQuery()
            ' Returning here still runs the Finally block, which disposes the built command.
            Return True
        Catch sqlEX_ As SqlException
            With Err_
                .ErrDesc = sqlEX_.Message
                .ErrNumber = Err.Number & "/" & sqlEX_.ErrorCode
                .ErrRutine = ClassFullName_ & "Insert_"
            End With
        Catch Ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Insert_"
            End With
        Finally
            Sql_.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Replaces a detail row's good, unit, quantity, technical number and description and rebuilds
    ''' its component rows to match the new good and quantity. The header, parent, company and
    ''' unique identifier of the row are left unchanged.
    ''' </summary>
    Public Function Update_(ByVal RowID_ As Long, ByVal CM_Good_ID_ As Long, ByVal CM_GoodTechnicalNoH_ID_ As Object, ByVal CM_MeasureUnit_ID_ As Long, ByVal Quantity_ As Decimal, ByVal RowDesc_ As String) As Boolean
        Update_ = False
        Try

            ' Existing component rows are removed before anything else, so old components
            ' disappear even if the new good is not of type 2, and quantities are always
            ' recomputed from the new Quantity_.
            If Not Delete_2(RowID_) Then Exit Function 'حذف سطرهای کامپوننتی
            If Not Update_2(RowID_, CM_Good_ID_, CM_GoodTechnicalNoH_ID_, CM_MeasureUnit_ID_, Quantity_, RowDesc_) Then Exit Function     'ویرایش سطر
            Dim CM_Good_ As New ERP_DatabaseLayer.CommodityManagement.CM_Good
            ' Same rule as in Insert_: only good type 2 gets component rows.
            If CM_Good_.Get_CM_Fix_GoodType1_ID(CM_Good_ID_) = 2 Then

                'اگر کالای جدید از نوع کامپوننتی است سطرهای کامپوننتی درج میشوند
                Dim ParenID_ As Long = RowID_
                ' The header id is read back from the row itself because Update_ does not receive
                ' it; that read uses its own connection, so it sees this transaction's changes
                ' only because of the READ UNCOMMITTED setting in Get_PR_PurchaseOrderH_ID.
                Dim PR_PurchaseOrderH_ID_ As Long = Get_PR_PurchaseOrderH_ID(RowID_)
                ' -1 means the row was not found or the lookup failed; Update_ then returns False
                ' after the component rows were already deleted and the row updated, leaving
                ' rollback to the caller.
                If PR_PurchaseOrderH_ID_ = -1 Then Exit Function

                Dim CM_GoodComponents As New ERP_DatabaseLayer.CommodityManagement.CM_GoodComponents
                Dim CM_GoodComponents_DT As DataTable = CM_GoodComponents.Select_All(CM_Good_ID_, "")
                For I As Integer = 0 To CM_GoodComponents_DT.Rows.Count - 1
                    Dim CM_Good_ID_Component As Long = CLng(Validating.GetNumericValue(CM_GoodComponents_DT.Rows(I).Item("CM_Good_ID_Component"), -1))
                    Dim CM_MeasureUnit_ID_Component As Long = CLng(Validating.GetNumericValue(CM_GoodComponents_DT.Rows(I).Item(CM_MeasureUnit_ID), -1))
                    Dim ComponentQuantity As Decimal = Validating.GetNumericValue(CM_GoodComponents_DT.Rows(I).Item("ComponentQuantity"), -1)
                    Dim NewUniqueIdentifierValue_ As String = Get_UniqueIdentifier.ToString
                    ' Example: new Quantity_ 2 and ComponentQuantity 4 give a component row with
                    ' Quantity 8.
                    Dim Quantity_Component_ As Decimal = Quantity_ * ComponentQuantity
                    If Not Insert_2(PR_PurchaseOrderH_ID_, CM_Good_ID_Component, (-1), CM_MeasureUnit_ID_Component, ParenID_, Quantity_Component_, "", NewUniqueIdentifierValue_) Then Exit Function
                Next
            End If

            Update_ = True
        Catch sqlEX_ As SqlException
            With Err_
                .ErrDesc = sqlEX_.Message
                .ErrNumber = Err.Number & "/" & sqlEX_.ErrorCode
                .ErrRutine = ClassFullName_ & "Update_"
            End With
        Catch Ex_ As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Update_"
            End With
        End Try
    End Function
    ''' <summary>
    ''' Updates only the editable columns of one row, matched by RowID; returns True only after
    ''' ExecuteNonQuery runs without an exception, even if no row matched.
    ''' </summary>
    Private Function Update_2(ByVal RowID_ As Long, ByVal CM_Good_ID_ As Long, ByVal CM_GoodTechnicalNoH_ID_ As Object, ByVal CM_MeasureUnit_ID_ As Long, ByVal Quantity_ As Decimal, ByVal RowDesc_ As String) As Boolean
        Update_2 = False
        Dim Sql_ As New SqlCommand

        Try

            ' The same -1 to NULL sentinel conversion as in Insert_2 for the optional technical
            ' number.
            If CM_GoodTechnicalNoH_ID_ = (-1) Then CM_GoodTechnicalNoH_ID_ = DBNull.Value

            Dim Columns_() As Object = {CM_Good_ID, CM_MeasureUnit_ID, Quantity, CM_GoodTechnicalNoH_ID, RowDesc}
            Dim Values_() As Object = {CM_Good_ID_, CM_MeasureUnit_ID_, Quantity_, CM_GoodTechnicalNoH_ID_, RowDesc_}
            ' The WHERE clause names the @RowID placeholder, and the matching parameter is added
            ' to the built command afterwards, so the name in this string and in AddWithValue must
            ' stay identical.
            Dim Where_ As String = "(" & [RowID] & " = @RowID" & ")"
            Sql_ = SQL_Builder.Build_Update_Command(TableName_, Columns_, Values_, Where_)

            With Sql_
                .Connection = Connection_
                .Transaction = Transaction_
                .CommandTimeout = 300
                .Parameters.AddWithValue("@RowID", RowID_)
                .ExecuteNonQuery()
                Update_2 = True
            End With

        Catch sqlEX_ As SqlException
            With Err_
                .ErrDesc = sqlEX_.Message
                .ErrNumber = Err.Number & "/" & sqlEX_.ErrorCode
                .ErrRutine = ClassFullName_ & "Update_"
            End With
        Catch Ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Update_"
            End With
        Finally
            Sql_.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Sets only the FDateNeed column of one row and touches no component rows; the date string is
    ''' stored exactly as given, with no parsing or format check.
    ''' </summary>
    Public Function Update_FDateNeed(ByVal RowID_ As Long, ByVal FDateNeed_ As String) As Boolean
        Update_FDateNeed = False
        ' Starts as Nothing, so the Finally block disposes only a command the builder actually
        ' returned.
        Dim Sql_ As SqlCommand = Nothing

        Try
            Dim Columns_() As Object = {FDateNeed}
            Dim Values_() As Object = {FDateNeed_}
            Dim Where_ As String = "(" & [RowID] & " = @RowID" & ")"
            Sql_ = SQL_Builder.Build_Update_Command(TableName_, Columns_, Values_, Where_)

            With Sql_
                .Connection = Connection_
                .Transaction = Transaction_
                .CommandTimeout = 300
                .Parameters.AddWithValue("@RowID", RowID_)
                .ExecuteNonQuery()
            End With
            Update_FDateNeed = True
        Catch sqlEX_ As SqlException
            With Err_
                .ErrDesc = sqlEX_.Message
                .ErrNumber = Err.Number & "/" & sqlEX_.ErrorCode
                .ErrRutine = ClassFullName_ & "Update_FDateNeed"
            End With
        Catch Ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Update_FDateNeed"
            End With
        Finally
            If Sql_ IsNot Nothing Then Sql_.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Removes one detail row together with its component rows; returns False with Err_ set if
    ''' either step fails.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Long) As Boolean
        Delete_ = False
        Try

            ' Children are deleted first so no component row is left pointing at a RowID that no
            ' longer exists.
            If Not Delete_2(RowID_) Then Exit Function 'حذف سطرهای کامپوننتی
            If Not Delete_3(RowID_) Then Exit Function 'حذف سطر اصلی
            Delete_ = True
        Catch sqlEX_ As SqlException
            With Err_
                .ErrDesc = sqlEX_.Message
                .ErrNumber = Err.Number & "/" & sqlEX_.ErrorCode
                .ErrRutine = ClassFullName_ & "Delete_"
            End With
        Catch Ex_ As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Delete_"
            End With
        End Try
    End Function
    ''' <summary>
    ''' Deletes every row whose parent column equals the given RowID, one level deep; a row with no
    ''' children returns True without deleting anything.
    ''' </summary>
    Private Function Delete_2(ByVal PR_PurchaseOrderD_ID_ As Long) As Boolean
        Delete_2 = False
        Try

            ' Select_All_2 runs on its own connection outside Transaction_, and it throws on
            ' failure, which is caught below and turned into a False result.
            Dim PR_PurchaseOrderD_DT As DataTable = Select_All_2(PR_PurchaseOrderD_ID_, "")
            For I As Integer = 0 To PR_PurchaseOrderD_DT.Rows.Count - 1
                ' Each child's RowID comes from the fetched table and is deleted individually
                ' through Delete_3 in the shared transaction.
                Dim RowID_ As Long = CLng(Validating.GetNumericValue(PR_PurchaseOrderD_DT.Rows(I).Item(RowID), -1))
                If Not Delete_3(RowID_) Then Exit Function
            Next

            Delete_2 = True
        Catch sqlEX_ As SqlException
            With Err_
                .ErrDesc = sqlEX_.Message
                .ErrNumber = Err.Number & "/" & sqlEX_.ErrorCode
                .ErrRutine = ClassFullName_ & "Delete_2"
            End With
        Catch Ex_ As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Delete_2"
            End With
        End Try
    End Function
    ''' <summary>
    ''' Deletes exactly the row whose RowID matches, using the shared connection and transaction; it
    ''' does not look at child rows, so callers wanting a cascade use Delete_.
    ''' </summary>
    Private Function Delete_3(ByVal RowID_ As Long) As Boolean
        Delete_3 = False
        Dim Sql_ As New SqlCommand
        Try

            Dim Columns_() As Object = {RowID}
            Dim Values_() As Object = {RowID_}
            Sql_ = SQL_Builder.Build_Delete_Command(TableName_, Columns_, Values_)

            With Sql_
                .Connection = Connection_
                .Transaction = Transaction_
                .CommandTimeout = 300
                .ExecuteNonQuery()
                Delete_3 = True
            End With

        Catch sqlEX_ As SqlException
            With Err_
                .ErrDesc = sqlEX_.Message
                .ErrNumber = Err.Number & "/" & sqlEX_.ErrorCode
                .ErrRutine = ClassFullName_ & "Delete_3"
            End With
        Catch Ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Delete_3"
            End With
        Finally
            Sql_.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Clears all detail rows of one purchase-order header: Select_All returns only top-level rows,
    ''' and Delete_ removes each one together with its component rows.
    ''' </summary>
    Public Function Delete_4(ByVal PR_PurchaseOrderH_ID_ As Long) As Boolean
        Delete_4 = False
        Try
            Dim PR_PurchaseOrderH_DT As DataTable = Select_All(PR_PurchaseOrderH_ID_, "")
            For I As Integer = 0 To PR_PurchaseOrderH_DT.Rows.Count - 1
                Dim RowID_ As Long = CLng(Validating.GetNumericValue(PR_PurchaseOrderH_DT.Rows(I).Item(RowID), -1))
                ' Stops at the first failed delete and returns False; rows deleted so far stay
                ' deleted unless the caller rolls back.
                If Not Delete_(RowID_) Then Exit Function
            Next
            Delete_4 = True
        Catch sqlEX_ As SqlException
            With Err_
                .ErrDesc = sqlEX_.Message
                .ErrNumber = Err.Number & "/" & sqlEX_.ErrorCode
                .ErrRutine = ClassFullName_ & "Delete_4"
            End With
        Catch Ex_ As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Delete_4"
            End With
        End Try
    End Function

    ''' <summary>
    ''' Returns the raw table row for one RowID with no joined names, or an empty table when no row
    ''' matches.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable
        Dim Dataset_ As New DataSet
        Dim DataAdapter_ As New SqlDataAdapter
        ' This local Connection_ hides the class field, so the query runs on a fresh connection
        ' from CnString and never inside Transaction_.
        Dim Connection_ As New SqlConnection(CnString)
        Dim Sql_ As New SqlCommand

        Try
            Connection_.Open()
            Dim Where_ As String = "(" & [RowID] & " = @RowID" & ")"
            Sql_ = SQL_Builder.Build_SelectAll_Command(TableName_, Where_)
            With Sql_
                .Connection = Connection_
                ' Read commands allow 2000 seconds, while the write commands use 300.
                .CommandTimeout = 2000
                .Parameters.AddWithValue("@RowID", RowID_)
                DataAdapter_.SelectCommand = Sql_
                DataAdapter_.Fill(Dataset_)
            End With

        Catch sqlEX_ As SqlException
            With Err_
                .ErrDesc = sqlEX_.Message
                .ErrNumber = Err.Number & "/" & sqlEX_.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
            ' Unlike the write methods, read failures are recorded in Err_ and then rethrown, so
            ' callers receive the exception instead of an empty result.
            Throw
        Catch Ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
            Throw
        Finally
            Sql_.Dispose()
            DataAdapter_.Dispose()
            If Connection_.State = ConnectionState.Open Then Connection_.Close()
        End Try

        ' Fill creates the first table of the new DataSet even when no rows match, so Tables(0)
        ' exists on every path that reaches this line.
        Return Dataset_.Tables(0)
    End Function
    ''' <summary>
    ''' Lists the top-level detail rows of a header together with the good name, unit name,
    ''' technical number, barcode in the company's default coding system and a count of component
    ''' rows.
    ''' </summary>
    Public Function Select_All(ByVal PR_PurchaseOrderH_ID_ As Long, ByVal Where_ As String) As DataTable
        Dim Dataset_ As New DataSet
        Dim DataAdapter_ As New SqlDataAdapter
        Dim Connection_ As New SqlConnection(CnString)
        Dim Sql_ As New SqlCommand
        Try
            Dim Str_Declare As String = ""
            ' Picks the company's default coding system into a variable first; if none exists the
            ' variable stays NULL, the barcode join matches nothing and Barcode comes back NULL.
            Str_Declare &= "DECLARE @CM_CodingSystems_ID AS INT" & vbCrLf
            Str_Declare &= "SELECT @CM_CodingSystems_ID = CS.RowID" & vbCrLf
            Str_Declare &= "FROM CM_CodingSystems CS" & vbCrLf
            Str_Declare &= "WHERE (CS.IsDefault = 1)" & vbCrLf
            Str_Declare &= "AND (CS.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            Str_Declare &= vbCrLf

            Dim Str_Select As String = ""
            Str_Select &= "SELECT A.*" & vbCrLf
            Str_Select &= ",GC.Barcode" & vbCrLf
            Str_Select &= ",G.RowName AS CM_Good_ID_N" & vbCrLf
            Str_Select &= ",MU.RowName AS CM_MeasureUnit_ID_N" & vbCrLf
            Str_Select &= ",GTNH.TechnicalNo" & vbCrLf
            ' Count_DocD is the number of component rows that point at each row, e.g. 3 for a
            ' type-2 good with three component entries, 0 for any other good.
            Str_Select &= ",(SELECT COUNT(*) FROM PR_PurchaseOrderD DD WHERE (DD.PR_PurchaseOrderD_ID = A.RowID)) AS Count_DocD" & vbCrLf
            Str_Select &= "FROM PR_PurchaseOrderD A " & vbCrLf
            Str_Select &= "LEFT JOIN CM_Good G ON A.CM_Good_ID = G.RowID" & vbCrLf
            ' A good with more than one code in the default coding system would make its row
            ' appear once per code.
            Str_Select &= "LEFT JOIN CM_GoodCodes GC ON A.CM_Good_ID = GC.CM_Good_ID AND GC.CM_CodingSystems_ID = @CM_CodingSystems_ID" & vbCrLf
            Str_Select &= "LEFT JOIN CM_MeasureUnit MU ON A.CM_MeasureUnit_ID = MU.RowID" & vbCrLf
            Str_Select &= "LEFT JOIN CM_GoodTechnicalNoH GTNH ON A.CM_GoodTechnicalNoH_ID = GTNH.RowID" & vbCrLf
            Str_Select &= "WHERE (A.PR_PurchaseOrderH_ID = @PR_PurchaseOrderH_ID)" & vbCrLf
            ' Restricts the list to top-level rows; component rows are read through Select_All_2.
            Str_Select &= "AND (A.PR_PurchaseOrderD_ID IS NULL)" & vbCrLf
            Str_Select &= vbCrLf

            Dim _Str_ As String = ""
            ' READ UNCOMMITTED lets this separate connection read rows that the caller's open
            ' transaction has not committed, without waiting on its locks.
            _Str_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            _Str_ &= Str_Declare & vbCrLf
            _Str_ &= "SELECT * FROM " & vbCrLf
            _Str_ &= "(" & Str_Select & ")Q" & vbCrLf
            ' The caller's filter is appended verbatim after WHERE (1=1), so it must start with
            ' AND (or be empty) and may refer to any column of the inner query Q, including the
            ' computed aliases.
            _Str_ &= "WHERE (1=1) " & vbCrLf
            _Str_ &= Where_ & vbCrLf
            _Str_ &= vbCrLf

            Connection_.Open()
            With Sql_
                .Connection = Connection_
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = _Str_
                With .Parameters
                    .AddWithValue("@PR_PurchaseOrderH_ID", PR_PurchaseOrderH_ID_)
                    ' The company id feeds only the coding-system lookup; the row filter is the
                    ' header id alone.
                    .AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                End With
                DataAdapter_.SelectCommand = Sql_
                DataAdapter_.Fill(Dataset_)
            End With

        Catch sqlEX_ As SqlException
            With Err_
                .ErrDesc = sqlEX_.Message
                .ErrNumber = Err.Number & "/" & sqlEX_.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_All"
            End With
            Throw
        Catch Ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_All"
            End With
            Throw
        Finally
            Sql_.Dispose()
            DataAdapter_.Dispose()
            If Connection_.State = ConnectionState.Open Then Connection_.Close()
        End Try

        Return Dataset_.Tables(0)
    End Function
    ''' <summary>
    ''' Same query shape as Select_All but returns the component rows whose parent column equals the
    ''' given RowID, which is how Delete_2 finds children.
    ''' </summary>
    Public Function Select_All_2(ByVal PR_PurchaseOrderD_ID_ As Long, ByVal Where_ As String) As DataTable
        Dim Dataset_ As New DataSet
        Dim DataAdapter_ As New SqlDataAdapter
        Dim Connection_ As New SqlConnection(CnString)
        Dim Sql_ As New SqlCommand
        Try
            Dim Str_Declare As String = ""
            Str_Declare &= "DECLARE @CM_CodingSystems_ID AS INT" & vbCrLf
            Str_Declare &= "SELECT @CM_CodingSystems_ID = CS.RowID" & vbCrLf
            Str_Declare &= "FROM CM_CodingSystems CS" & vbCrLf
            Str_Declare &= "WHERE (CS.IsDefault = 1)" & vbCrLf
            Str_Declare &= "AND (CS.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            Str_Declare &= vbCrLf

            Dim Str_Select As String = ""
            Str_Select &= "SELECT A.*" & vbCrLf
            Str_Select &= ",GC.Barcode" & vbCrLf
            Str_Select &= ",G.RowName AS CM_Good_ID_N" & vbCrLf
            Str_Select &= ",MU.RowName AS CM_MeasureUnit_ID_N" & vbCrLf
            Str_Select &= ",GTNH.TechnicalNo" & vbCrLf
            Str_Select &= ",(SELECT COUNT(*) FROM PR_PurchaseOrderD DD WHERE (DD.PR_PurchaseOrderD_ID = A.RowID)) AS Count_DocD" & vbCrLf
            Str_Select &= "FROM PR_PurchaseOrderD A " & vbCrLf
            Str_Select &= "LEFT JOIN CM_Good G ON A.CM_Good_ID = G.RowID" & vbCrLf
            Str_Select &= "LEFT JOIN CM_GoodCodes GC ON A.CM_Good_ID = GC.CM_Good_ID AND GC.CM_CodingSystems_ID = @CM_CodingSystems_ID" & vbCrLf
            Str_Select &= "LEFT JOIN CM_MeasureUnit MU ON A.CM_MeasureUnit_ID = MU.RowID" & vbCrLf
            Str_Select &= "LEFT JOIN CM_GoodTechnicalNoH GTNH ON A.CM_GoodTechnicalNoH_ID = GTNH.RowID" & vbCrLf
            ' No top-level filter here: every row that names this parent is returned.
            Str_Select &= "WHERE (A.PR_PurchaseOrderD_ID = @PR_PurchaseOrderD_ID)" & vbCrLf
            Str_Select &= vbCrLf

            Dim _Str_ As String = ""
            _Str_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            _Str_ &= Str_Declare & vbCrLf
            _Str_ &= "SELECT * FROM " & vbCrLf
            _Str_ &= "(" & Str_Select & ")Q" & vbCrLf
            _Str_ &= "WHERE (1=1) " & vbCrLf
            _Str_ &= Where_ & vbCrLf
            _Str_ &= vbCrLf

            Connection_.Open()
            With Sql_
                .Connection = Connection_
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = _Str_
                With .Parameters
                    ' Pass a detail RowID here, not a header id; the filter is on the parent
                    ' column.
                    .AddWithValue("@PR_PurchaseOrderD_ID", PR_PurchaseOrderD_ID_)
                    .AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                End With
                DataAdapter_.SelectCommand = Sql_
                DataAdapter_.Fill(Dataset_)
            End With

        Catch sqlEX_ As SqlException
            With Err_
                .ErrDesc = sqlEX_.Message
                .ErrNumber = Err.Number & "/" & sqlEX_.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_All_2"
            End With
            Throw
        Catch Ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_All_2"
            End With
            Throw
        Finally
            Sql_.Dispose()
            DataAdapter_.Dispose()
            If Connection_.State = ConnectionState.Open Then Connection_.Close()
        End Try

        Return Dataset_.Tables(0)
    End Function

    ''' <summary>
    ''' Reads the header id of one detail row on its own connection; returns -1 when the read fails,
    ''' and -1 is also the fallback given to GetNumericValue for a result it cannot read as a
    ''' number, such as no matching row.
    ''' </summary>
    Public Function Get_PR_PurchaseOrderH_ID(ByVal RowID_ As Long) As Long
        Get_PR_PurchaseOrderH_ID = -1
        Dim Connection_ As New SqlConnection(CnString)
        Dim Sql_ As New SqlCommand
        Try
            Dim _Str_ As String = ""
            _Str_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            _Str_ &= "SELECT PR_PurchaseOrderH_ID " & vbCrLf
            _Str_ &= "FROM PR_PurchaseOrderD A" & vbCrLf
            _Str_ &= "WHERE (A.RowID = @RowID)" & vbCrLf
            _Str_ &= vbCrLf

            Connection_.Open()
            With Sql_
                .Connection = Connection_
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = _Str_
                .Parameters.AddWithValue("@RowID", RowID_)
                ' ExecuteScalar yields the first column of the first row, so a single RowID match
                ' gives its header id directly.
                Get_PR_PurchaseOrderH_ID = CLng(Validating.GetNumericValue(.ExecuteScalar, -1))
            End With

        Catch sqlEX_ As SqlException
            With Err_
                .ErrDesc = sqlEX_.Message
                .ErrNumber = Err.Number & "/" & sqlEX_.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_PR_PurchaseOrderH_ID"
            End With
        Catch Ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Get_PR_PurchaseOrderH_ID"
            End With
        Finally
            Sql_ = Nothing
            If Connection_.State = ConnectionState.Open Then Connection_.Close()
        End Try
    End Function
    ''' <summary>
    ''' Reads the good id of one detail row, with the same -1 results and error handling as
    ''' Get_PR_PurchaseOrderH_ID.
    ''' </summary>
    Public Function Get_CM_Good_ID(ByVal RowID_ As Long) As Long
        Get_CM_Good_ID = -1
        Dim Connection_ As New SqlConnection(CnString)
        Dim Sql_ As New SqlCommand
        Try
            Dim _Str_ As String = ""
            _Str_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            _Str_ &= "SELECT CM_Good_ID " & vbCrLf
            _Str_ &= "FROM PR_PurchaseOrderD A" & vbCrLf
            _Str_ &= "WHERE (A.RowID = @RowID)" & vbCrLf
            _Str_ &= vbCrLf

            Connection_.Open()
            With Sql_
                .Connection = Connection_
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = _Str_
                .Parameters.AddWithValue("@RowID", RowID_)
                Get_CM_Good_ID = CLng(Validating.GetNumericValue(.ExecuteScalar, -1))
            End With

        Catch sqlEX_ As SqlException
            With Err_
                .ErrDesc = sqlEX_.Message
                .ErrNumber = Err.Number & "/" & sqlEX_.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_CM_Good_ID"
            End With
        Catch Ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Get_CM_Good_ID"
            End With
        Finally
            Sql_ = Nothing
            If Connection_.State = ConnectionState.Open Then Connection_.Close()
        End Try
    End Function
    ''' <summary>
    ''' Counts all detail rows of a header, component rows included, because there is no filter on
    ''' the parent column; returns -1 on error.
    ''' </summary>
    Public Function Get_Count_RowID(ByVal PR_PurchaseOrderH_ID_ As Long) As Long
        Get_Count_RowID = -1
        Dim Connection_ As New SqlConnection(CnString)
        Dim Sql_ As New SqlCommand
        Try
            Dim _Str_ As String = ""
            _Str_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            _Str_ &= "SELECT COUNT(A.RowID) " & vbCrLf
            _Str_ &= "FROM PR_PurchaseOrderD A" & vbCrLf
            _Str_ &= "WHERE (A.PR_PurchaseOrderH_ID = @PR_PurchaseOrderH_ID)" & vbCrLf
            _Str_ &= vbCrLf

            Connection_.Open()
            With Sql_
                .Connection = Connection_
                ' No CommandTimeout is set, so this command keeps the SqlCommand default of 30
                ' seconds, unlike the other reads here.
                .CommandType = CommandType.Text
                .CommandText = _Str_
                .Parameters.AddWithValue("@PR_PurchaseOrderH_ID", PR_PurchaseOrderH_ID_)
                Get_Count_RowID = CLng(Validating.GetNumericValue(.ExecuteScalar, -1))
            End With

        Catch sqlEX_ As SqlException
            With Err_
                .ErrDesc = sqlEX_.Message
                .ErrNumber = Err.Number & "/" & sqlEX_.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_Count_RowID"
            End With
        Catch Ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Get_Count_RowID"
            End With
        Finally
            Sql_ = Nothing
            If Connection_.State = ConnectionState.Open Then Connection_.Close()
        End Try
    End Function

End Class
End Namespace
