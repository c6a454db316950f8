Imports System.Data.SqlClient
Imports WelmeviaLibrary
Imports WelmeviaLibrary.WelmeviaValidation
Imports ERP_Common
Imports WelmeviaLibrary.WelmeviaSQL
Imports ERP_DatabaseLayer.GeneralDatabase
Namespace Treasury
 ''' <summary>
 ''' Data access for TR_ChequePrintControlsProperty rows, which store the layout and appearance of
 ''' one cheque print control: position, size, font, colors, visibility, text and alignment.
 ''' Insert_, Update_ and Delete_ run on the caller's Connection and Transaction and report failure
 ''' by returning False. Select_By_RowID and Select_All open their own connection and rethrow
 ''' errors.
 ''' </summary>
 Public Class TR_ChequePrintControlsProperty
   ''' <summary>
   ''' Each method appends its own name to this prefix to form ErrRutine in PublicVariables.Err_.
   ''' </summary>
   Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Treasury.TR_ChequePrintControlsProperty."
    ''' <summary>
    ''' Column names shared by the insert and update column lists; callers can also use them to read
    ''' columns from the returned DataTables.
    ''' </summary>
    Public Const TableName_ As String = "TR_ChequePrintControlsProperty"
    Public Const RowID As String = "RowID"
    Public Const GN_Company_ID As String = "GN_Company_ID"
    ''' <summary>
    ''' Links the property row to its parent row in TR_ChequePrintControls; Select_All filters by
    ''' this column.
    ''' </summary>
    Public Const TR_ChequePrintControls_ID As String = "TR_ChequePrintControls_ID"
    Public Const Control_Top As String = "Control_Top"
    Public Const Control_Left As String = "Control_Left"
    Public Const Control_Width As String = "Control_Width"
    Public Const Control_Height As String = "Control_Height"
    Public Const Control_FontName As String = "Control_FontName"
    Public Const Control_FontSize As String = "Control_FontSize"
    Public Const Control_FontStyle As String = "Control_FontStyle"
    Public Const Control_FontGdiCharSet As String = "Control_FontGdiCharSet"
    ''' <summary>
    ''' Colors are stored as strings and no conversion happens here, so their format is whatever
    ''' callers write and read back.
    ''' </summary>
    Public Const Control_ForeColor As String = "Control_ForeColor"
    Public Const Control_BackColor As String = "Control_BackColor"
    Public Const Control_Visible As String = "Control_Visible"
    Public Const Control_Enabled As String = "Control_Enabled"
    Public Const Control_RightToLeft As String = "Control_RightToLeft"
    Public Const Control_Text As String = "Control_Text"
    Public Const Control_TextAlign As String = "Control_TextAlign"
    Public Const Control_TextPrifix As String = "Control_TextPrifix"
    Public Const Control_TextSuffix As String = "Control_TextSuffix"
    Public Const RowDesc As String = "RowDesc"
    Public Const UniqueIdentifierValue As String = "UniqueIdentifierValue"
    ''' <summary>
    ''' Used by Insert_, Update_ and Delete_; the Select methods declare a local Connection_ that
    ''' hides this field.
    ''' </summary>
    Dim Transaction_ As SqlTransaction
    Dim Connection_ As SqlConnection
    ''' <summary>
    ''' Must be the transaction open on Connection, if any. That lets SqlClient accept the commands
    ''' and makes all writes commit or roll back together.
    ''' </summary>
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
    ''' <summary>
    ''' When several Insert_, Update_ or Delete_ calls share one transaction through this overload,
    ''' the caller can roll back all of them if one fails midway.
    ''' </summary>
    Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub
    ''' <summary>
    ''' Suits the Select methods; the write methods fail and return False until Connection is set.
    ''' </summary>
    Public Sub New()
    End Sub
    ''' <summary>
    ''' Inserts one property row for the current company under the given control. Returns True only
    ''' if ExecuteNonQuery raised nothing; errors go to PublicVariables.Err_ and are reported as
    ''' False.
    ''' </summary>
    Public Function Insert_(ByVal TR_ChequePrintControls_ID_ As Int64, _
                    ByVal Control_Top_ As Int32, _
                    ByVal Control_Left_ As Int32, _
                    ByVal Control_Width_ As Int32, _
                    ByVal Control_Height_ As Int32, _
                    ByVal Control_FontName_ As String, _
                    ByVal Control_FontSize_ As Decimal, _
                    ByVal Control_FontStyle_ As Int32, _
                    ByVal Control_FontGdiCharSet_ As Int32, _
                    ByVal Control_ForeColor_ As String, _
                    ByVal Control_BackColor_ As String, _
                    ByVal Control_Visible_ As Boolean, _
                    ByVal Control_Enabled_ As Boolean, _
                    ByVal Control_RightToLeft_ As Int32, _
                    ByVal Control_Text_ As String, _
                    ByVal Control_TextAlign_ As Int32, _
                    ByVal Control_TextPrifix_ As String, _
                    ByVal Control_TextSuffix_ As String, _
                    ByVal RowDesc_ As String, _
                    ByVal UniqueIdentifierValue_ As String _
                    ) As Boolean
        Dim Ret_ As Boolean = False
        Dim Command_ As New SqlClient.SqlCommand
        Try
            ' The company comes from the global current company. A RowID outside Int32 range makes
            ' CInt throw, which ends as False.
            Dim GN_Company_ID_ As Integer = CInt(PublicVariables.CurrentCompanyInfo_.RowID)
            ' The 21 columns and 21 values are paired by position, so adding a column means adding
            ' it at the same index in both arrays.
            Dim Columns_() As Object = {GN_Company_ID, TR_ChequePrintControls_ID, Control_Top, Control_Left, Control_Width, Control_Height, Control_FontName, Control_FontSize, Control_FontStyle, Control_FontGdiCharSet, Control_ForeColor, Control_BackColor, Control_Visible, Control_Enabled, Control_RightToLeft, Control_Text, Control_TextAlign, Control_TextPrifix, Control_TextSuffix, RowDesc, UniqueIdentifierValue}
            Dim Values_() As Object = {GN_Company_ID_, TR_ChequePrintControls_ID_, Control_Top_, Control_Left_, Control_Width_, Control_Height_, Control_FontName_, Control_FontSize_, Control_FontStyle_, Control_FontGdiCharSet_, Control_ForeColor_, Control_BackColor_, Control_Visible_, Control_Enabled_, Control_RightToLeft_, Control_Text_, Control_TextAlign_, Control_TextPrifix_, Control_TextSuffix_, RowDesc_, UniqueIdentifierValue_}
            Command_ = WelmeviaSQL.SQL_Builder.Build_Insert_Command(TableName_, Columns_, Values_)
            ' Same 300-second limit as the other writes; the Select methods allow 2000.
            Command_.CommandTimeout = 300
            Command_.Connection = Connection_
            Command_.Transaction = Transaction_
            Command_.ExecuteNonQuery()
            Ret_ = True
        Catch ex As SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Insert_"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Insert_"
        Finally
            Command_.Dispose()
        End Try
        Return Ret_
    End Function
    ''' <summary>
    ''' Overwrites the 17 appearance columns of the row with RowID_. GN_Company_ID,
    ''' TR_ChequePrintControls_ID, RowDesc and UniqueIdentifierValue keep their stored values.
    ''' </summary>
    Public Function Update_(ByVal RowID_ As Int64, _
         ByVal Control_Top_ As Int32, _
         ByVal Control_Left_ As Int32, _
         ByVal Control_Width_ As Int32, _
         ByVal Control_Height_ As Int32, _
         ByVal Control_FontName_ As String, _
         ByVal Control_FontSize_ As Decimal, _
         ByVal Control_FontStyle_ As Int32, _
         ByVal Control_FontGdiCharSet_ As Int32, _
         ByVal Control_ForeColor_ As String, _
         ByVal Control_BackColor_ As String, _
         ByVal Control_Visible_ As Boolean, _
         ByVal Control_Enabled_ As Boolean, _
         ByVal Control_RightToLeft_ As Int32, _
         ByVal Control_Text_ As String, _
         ByVal Control_TextAlign_ As Int32, _
         ByVal Control_TextPrifix_ As String, _
         ByVal Control_TextSuffix_ As String _
         ) As Boolean
        Dim Ret_ As Boolean = False
        Dim Command_ As New SqlClient.SqlCommand
        Try
            Dim Columns_() As Object = {Control_Top, Control_Left, Control_Width, Control_Height, Control_FontName, Control_FontSize, Control_FontStyle, Control_FontGdiCharSet, Control_ForeColor, Control_BackColor, Control_Visible, Control_Enabled, Control_RightToLeft, Control_Text, Control_TextAlign, Control_TextPrifix, Control_TextSuffix}
            Dim Values_() As Object = {Control_Top_, Control_Left_, Control_Width_, Control_Height_, Control_FontName_, Control_FontSize_, Control_FontStyle_, Control_FontGdiCharSet_, Control_ForeColor_, Control_BackColor_, Control_Visible_, Control_Enabled_, Control_RightToLeft_, Control_Text_, Control_TextAlign_, Control_TextPrifix_, Control_TextSuffix_}
            ' The filter text names @RowID, which is added only after the command is built. It
            ' must be in place before ExecuteNonQuery, or the statement fails with an undeclared
            ' variable.
            Command_ = WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, Columns_, Values_, "(RowID = @RowID)")
            Command_.CommandTimeout = 300
            Command_.Connection = Connection_
            Command_.Transaction = Transaction_
            Command_.Parameters.AddWithValue("@RowID", RowID_)
            ' The affected-row count is ignored, so a RowID that matches nothing still returns
            ' True.
            Command_.ExecuteNonQuery()
            Ret_ = True
        Catch ex As SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_"
        Finally
            Command_.Dispose()
        End Try
        Return Ret_
    End Function
    ''' <summary>
    ''' Deletes by RowID only, with no company or parent filter. As in Update_, True means no
    ''' exception was raised, even when no row matched.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Int64) As Boolean
        Dim Ret_ As Boolean = False
        Dim Command_ As New SqlClient.SqlCommand
        Try
            ' Build_Delete_Command receives RowID as its only column-value pair.
            Dim Columns_() As Object = {RowID}
            Dim Values_() As Object = {RowID_}
            Command_ = WelmeviaSQL.SQL_Builder.Build_Delete_Command(TableName_, Columns_, Values_)
            Command_.CommandTimeout = 300
            Command_.Connection = Connection_
            Command_.Transaction = Transaction_
            Command_.ExecuteNonQuery()
            Ret_ = True
        Catch ex As SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Delete_"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Delete_"
        Finally
            Command_.Dispose()
        End Try
        Return Ret_
    End Function
    ''' <summary>
    ''' Returns the row with this RowID as a one-table result, with no company filter. Errors are
    ''' logged and rethrown, so the Return is reached only after a successful Fill; no match gives
    ''' an empty table.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Int64) As DataTable
        Dim Ret_ As New DataSet
        Dim Adapter_ As New SqlDataAdapter
        ' This connection is separate from the Connection property. It does not join the caller's
        ' transaction and reads at the connection's default isolation level.
        Dim Connection_ As New SqlConnection(PublicVariables.CnString)
        Dim Command_ As New SqlClient.SqlCommand
        Try
            Connection_.Open()
            Command_ = WelmeviaSQL.SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
            Command_.CommandTimeout = 2000
            Command_.Connection = Connection_
            Command_.Parameters.AddWithValue("@RowID", RowID_)
            Adapter_.SelectCommand = Command_
            Adapter_.Fill(Ret_)
        Catch ex As SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
            Throw
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
            Throw
        Finally
            Command_.Dispose()
            Adapter_.Dispose()
            ' Closes only if Open succeeded, so a failed Open does not throw again from Finally.
            If Connection_.State = ConnectionState.Open Then Connection_.Close()
        End Try
        Return Ret_.Tables(0)
    End Function
    ''' <summary>
    ''' Returns every property row of one control for the current company, narrowed by Where_.
    ''' Where_ is appended after "WHERE (1=1)" on derived table Q, so it must begin with AND or OR
    ''' and use columns of Q. For example, "AND Control_Visible = 1" keeps only visible settings,
    ''' and "" keeps all of them.
    ''' </summary>
    Public Function Select_All(ByVal TR_ChequePrintControls_ID_ As Int64, ByVal Where_ As String) As DataTable
        Dim Ret_ As New DataSet
        Dim Adapter_ As New SqlDataAdapter
        Dim Connection_ As New SqlConnection(PublicVariables.CnString)
        Dim Command_ As New SqlClient.SqlCommand
        Try
            Dim Selection_ As String
            Selection_ = ""
            Selection_ &= "SELECT A.*" & vbCrLf
            Selection_ &= "FROM TR_ChequePrintControlsProperty A " & vbCrLf
            Selection_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            Selection_ &= "AND (A.TR_ChequePrintControls_ID = @TR_ChequePrintControls_ID)" & vbCrLf
            Selection_ &= vbCrLf
            Dim Sql_ As String
            Sql_ = ""
            ' READ UNCOMMITTED lets the query read rows still uncommitted in other transactions
            ' instead of waiting for their locks.
            Sql_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Sql_ &= "SELECT * FROM " & vbCrLf
            Sql_ &= "(" & Selection_ & ")Q" & vbCrLf
            Sql_ &= "WHERE (1=1) " & vbCrLf
            Sql_ &= Where_ & vbCrLf
            Sql_ &= vbCrLf
            Connection_.Open()
            Command_.CommandTimeout = 2000
            Command_.Connection = Connection_
            Command_.CommandType = CommandType.Text
            Command_.CommandText = Sql_
            With Command_
                ' The company comes from the global current company info, the same source Insert_
                ' uses for GN_Company_ID.
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@TR_ChequePrintControls_ID", TR_ChequePrintControls_ID_)
            End With
            Adapter_.SelectCommand = Command_
            Adapter_.Fill(Ret_)
        Catch ex As SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_All"
            Throw
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_All"
            Throw
        Finally
            Command_.Dispose()
            Adapter_.Dispose()
            If Connection_.State = ConnectionState.Open Then Connection_.Close()
        End Try
        ' The SET statement returns no result set, so Tables(0) holds the SELECT's rows.
        Return Ret_.Tables(0)
    End Function
End Class
End Namespace
