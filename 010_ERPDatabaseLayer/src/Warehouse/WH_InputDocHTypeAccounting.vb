#Region "Imports"
Imports ERP_Common.PublicVariables


Imports ERP_Common
Imports ERP_Common.Enums
Imports WelmeviaLibrary.WelmeviaSQL
Imports WelmeviaLibrary.FarsiDate
#End Region

Namespace Warehouse
#Region "class"
''' <summary>
''' Keeps WH_InputDocHTypeAccounting rows for each company. Insert_, Update_ and Delete_ run on the
''' Connection and Transaction the caller supplies. Select_By_RowID, Select_All and IsUnique_RowName
''' open their own connection from CnString instead.
''' </summary>
Public Class WH_InputDocHTypeAccounting
#Region "Members"
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Warehouse.WH_InputDocHTypeAccounting."
#End Region
#Region "Fields"
    Public Const TableName_ As String = "WH_InputDocHTypeAccounting"
#Region "Field Memebers"
    Public Const RowID As String = "RowID"
    Public Const GN_Company_ID As String = "GN_Company_ID"
    Public Const RowName As String = "RowName"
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
    ''' <summary>
    ''' Each Update_ call sends "RowUpdateVersion + 1" for this column, so the server raises it once
    ''' per update.
    ''' </summary>
    Public Const RowUpdateVersion As String = "RowUpdateVersion"
    Public Const UniqueIdentifierValue As String = "UniqueIdentifierValue"
#End Region
#End Region
#Region "Properties"
    ''' <summary>
    ''' ترنزکش ام اس اس کیو ال
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Transaction_ As SqlClient.SqlTransaction
    ''' <summary>
    ''' اتصال ام اس اس کیو ال
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Connection_ As SqlClient.SqlConnection
    ''' <summary>
    ''' Insert_, Update_ and Delete_ attach this transaction and the Connection to their commands
    ''' without opening anything. Both must therefore be set, through this property or the
    ''' constructor, and the transaction must belong to that connection.
    ''' </summary>
    Public Property Transaction() As SqlClient.SqlTransaction
        Set(ByVal value As SqlClient.SqlTransaction)
            Transaction_ = value
        End Set
        Get
            Return Transaction_
        End Get
    End Property
    Public Property Connection() As SqlClient.SqlConnection
        Set(ByVal value As SqlClient.SqlConnection)
            Connection_ = value
        End Set
        Get
            Return Connection_
        End Get
    End Property
#End Region
#Region "Sub/Functions"
    ''' <summary>
    ''' Use this constructor before calling the write methods. The parameterless one leaves both
    ''' fields Nothing, which suits only the select methods.
    ''' </summary>
    Public Sub New(ByVal _Transaction As SqlClient.SqlTransaction, _
        ByVal _Connection As SqlClient.SqlConnection)
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub
    Public Sub New()

    End Sub
    ''' <summary>
    ''' Returns True once the INSERT runs and False on any exception. Errors are not rethrown, only
    ''' recorded in Err_, so callers must check the return value and Err_.
    ''' </summary>
    Public Function Insert_( _
        ByVal RowName_ As String, _
        ByVal RowDesc_ As String, _
        ByVal UniqueIdentifierValue_ As String) As Boolean

        Dim RetVal As Boolean = False
        Dim cmd As New SqlClient.SqlCommand
        Try
            ' Company and user come from the session globals, not from parameters, so each new row
            ' is stamped with the current company and user.
            Dim CurrentCompanyID_ As Integer = CurrentCompanyInfo_.RowID
            Dim CurrentUserID_ As Integer = CurrentUserInfo_.RowID
            ' The insert date and time are text values from the WelmeviaLibrary helpers, stored in
            ' FDateInsert and FTimeInsert.
            Dim strFarsiDate_ As String = WelmeviaLibrary.FarsiDate.strFarsiDate
            Dim strTimeNow_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()
            ' Field_ and Value_ pair by position: the nth name takes the nth value, so both arrays
            ' must keep the same order and length. IsActive, InsertServerDateTime and
            ' RowUpdateVersion are not supplied, so the table decides their values.
            Dim Field_() As Object = {GN_Company_ID, _
                                        RowName, _
                                        RowDesc, _
                                        UniqueIdentifierValue, _
                                        InsertedBy, _
                                        FDateInsert, _
                                        FTimeInsert}
            Dim Value_() As Object = {CurrentCompanyID_, _
                                        RowName_, _
                                        RowDesc_, _
                                        UniqueIdentifierValue_, _
                                        CurrentUserID_, _
                                        strFarsiDate_, _
                                        strTimeNow_}
            cmd = SQL_Builder.Build_Insert_Command(TableName_, Field_, Value_)
            cmd.Connection = Connection_
            cmd.Transaction = Transaction_
            cmd.CommandTimeout = 300
            ' The command runs on Connection_. If that connection is Nothing or closed, the
            ' exception is caught and the method returns False.
            cmd.ExecuteNonQuery()
            RetVal = True
        Catch SQL_EXP As SqlClient.SqlException
            With Err_
                .ErrDesc = SQL_EXP.Message
                .ErrNumber = Err.Number & "/" & SQL_EXP.ErrorCode
                .ErrRutine = ClassFullName_ & "Insert_"
            End With
        Catch EXP As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Insert_"
            End With
        Finally
            cmd.Dispose()
        End Try
        Return RetVal
    End Function
    ''' <summary>
    ''' Returns True when the UPDATE runs and False on an exception, as Insert_ does. The affected
    ''' row count is ignored, so a RowID that matches nothing still gives True. Company and insert
    ''' columns are left unchanged.
    ''' </summary>
    Public Function Update_( _
        ByVal RowID_ As Long, _
        ByVal RowName_ As String, _
        ByVal RowDesc_ As String, _
        ByVal IsActive_ As Boolean) As Boolean
        Dim RetVal As Boolean = False
        Dim cmd As New SqlClient.SqlCommand
        Try
            Dim CurrentUserID_ As Integer = CurrentUserInfo_.RowID
            Dim strFarsiDate_ As String = WelmeviaLibrary.FarsiDate.strFarsiDate
            Dim strTimeNow_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()
            ' These two values hold the "<<Sql_Keyword>> " marker followed by SQL text (GETDATE()
            ' and RowUpdateVersion + 1) instead of plain data. How the marker is handled is
            ' decided by SQL_Builder.Build_Update_Command.
            Dim sqlKey_ As String = "<<Sql_Keyword>> GETDATE() "
            Dim sqlKey2_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "
            ' Pairs with Value_ by position. For example, the 7th field, UpdateServerDateTime,
            ' takes sqlKey_, and the 8th, RowUpdateVersion, takes sqlKey2_.
            Dim Field_() As Object = {RowName, _
                                        IsActive, _
                                        RowDesc, _
                                        UpdatedBy, _
                                        FDateUpdate, _
                                        FTimeUpdate, _
                                        UpdateServerDateTime, _
                                        RowUpdateVersion}
            Dim Value_() As Object = {RowName_, _
                                        IsActive_, _
                                        RowDesc_, _
                                        CurrentUserID_, _
                                        strFarsiDate_, _
                                        strTimeNow_, _
                                        sqlKey_, _
                                        sqlKey2_}
            ' The @RowID in this filter is bound by the parameter added just below.
            cmd = SQL_Builder.Build_Update_Command(TableName_, Field_, Value_, "(RowID = @RowID)")
            cmd.Connection = Connection_
            cmd.Transaction = Transaction_
            cmd.CommandTimeout = 300
            cmd.Parameters.AddWithValue("@RowID", RowID_)
            cmd.ExecuteNonQuery()
            RetVal = True
        Catch SQL_EXP As SqlClient.SqlException
            With Err_
                .ErrDesc = SQL_EXP.Message
                .ErrNumber = Err.Number & "/" & SQL_EXP.ErrorCode
                .ErrRutine = ClassFullName_ & "Update_"
            End With
        Catch EXP As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Update_"
            End With
        Finally
            cmd.Dispose()
        End Try
        Return RetVal
    End Function

    ''' <summary>
    ''' حذف سطر
    ''' </summary>
    ''' <param name="RowID_"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Delete_(ByVal RowID_ As Long) As Boolean
        ' Returns True when the command runs, even if no row had that RowID, and False with Err_
        ' filled on an exception.
        Dim RetVal As Boolean = False
        Dim cmd As New SqlClient.SqlCommand
        Try
            ' A single name/value pair asks SQL_Builder for a delete keyed on RowID alone.
            Dim Field_() As Object = {RowID}
            Dim Value_() As Object = {RowID_}
            cmd = SQL_Builder.Build_Delete_Command(TableName_, Field_, Value_)
            cmd.Connection = Connection_
            cmd.Transaction = Transaction_
            cmd.CommandTimeout = 300
            cmd.ExecuteNonQuery()
            RetVal = True
        Catch SQL_EXP As SqlClient.SqlException
            With Err_
                .ErrDesc = SQL_EXP.Message
                .ErrNumber = Err.Number & "/" & SQL_EXP.ErrorCode
                .ErrRutine = ClassFullName_ & "Delete_"
            End With
        Catch EXP As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Delete_"
            End With
        Finally
            cmd.Dispose()
        End Try
        Return RetVal
    End Function

    ''' <summary>
    ''' بازیابی اطلاعات یک سطر از روی شماره شناسایی سطر
    ''' </summary>
    ''' <param name="RowID_"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable
        ' Unlike Select_All, this lookup does not filter by company, so any company's row with
        ' that RowID is returned.
        Dim ds As New Data.DataSet
        Dim DataAdap As New SqlClient.SqlDataAdapter
        Dim Cnn As New SqlClient.SqlConnection(CnString)
        Dim cmd As New SqlClient.SqlCommand
        Try
            Cnn.Open()
            cmd = SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
            cmd.Connection = Cnn
            cmd.CommandTimeout = 2000
            cmd.Parameters.AddWithValue("@RowID", RowID_)
            DataAdap.SelectCommand = cmd
            DataAdap.Fill(ds)
        Catch SQL_EXP As SqlClient.SqlException
            With Err_
                .ErrDesc = SQL_EXP.Message
                .ErrNumber = Err.Number & "/" & SQL_EXP.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
            Throw
        Catch EXP As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
            Throw
        Finally
            cmd.Dispose()
            DataAdap.Dispose()
            If Cnn.State = Data.ConnectionState.Open Then Cnn.Close()
        End Try
        Return ds.Tables(0)
    End Function

    ''' <summary>
    ''' IsActive_ picks the IsActive filter, Where_ is appended after "WHERE (1=1)" and needs a
    ''' leading connective, and SortFileds_ becomes ORDER BY when it is not blank. SortFileds_ must
    ''' not be Nothing, because Trim is called on it.
    ''' </summary>
    Public Function Select_All(ByVal IsActive_ As Enums.IsActive, ByVal Where_ As String, ByVal SortFileds_ As String) As DataTable
        Dim ds As New Data.DataSet
        Dim DataAdap As New SqlClient.SqlDataAdapter
        Dim Cnn As New SqlClient.SqlConnection(CnString)
        Dim cmd As New SqlClient.SqlCommand
        Try
            Dim WhereActive As String = ""
            ' A value that matches none of the three cases leaves WhereActive empty, which works
            ' the same as All.
            Select Case IsActive_
                Case Enums.IsActive.All
                    WhereActive = ""
                Case Enums.IsActive.Active
                    WhereActive = "and (A.IsActive=1)"
                Case Enums.IsActive.UnActive
                    WhereActive = "and (A.IsActive=0)"
            End Select

            Dim SqlTxt As String = ""
            SqlTxt += "SELECT A.*" & vbCrLf
            ' The LEFT JOINs keep rows whose InsertedBy or UpdatedBy has no SC_UserInfo match.
            ' Those rows get NULL in InsertedBy_N or UpdatedBy_N.
            SqlTxt += ",U1.RowName AS InsertedBy_N" & vbCrLf
            SqlTxt += ",U2.RowName AS UpdatedBy_N" & vbCrLf
            SqlTxt += "FROM WH_InputDocHTypeAccounting A " & vbCrLf
            SqlTxt += "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
            SqlTxt += "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
            ' The company filter sits in the inner query and is bound to the current company
            ' below, so callers only ever get rows for that company.
            SqlTxt += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SqlTxt &= " " & WhereActive & vbCrLf

            Dim SqlText_ As String = ""
            SqlText_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SqlText_ += "SELECT * FROM " & vbCrLf
            ' Wrapping the query as Q lets Where_ and SortFileds_ use the InsertedBy_N and
            ' UpdatedBy_N aliases, which a WHERE on the same SELECT could not reference. For
            ' example, Active with "AND Q.UpdatedBy_N IS NULL" and sort "RowName" lists active
            ' rows that have no matching updater, ordered by name.
            SqlText_ &= "(" & SqlTxt & ")Q" & vbCrLf
            SqlText_ &= "WHERE (1=1) " & vbCrLf
            SqlText_ &= " " & Where_ & vbCrLf
            If SortFileds_.Trim.Length > 0 Then
                SqlText_ &= "ORDER BY " & SortFileds_ & vbCrLf
            End If
            SqlText_ &= vbCrLf
            Cnn.Open()
            cmd.Connection = Cnn
            cmd.CommandTimeout = 2000
            cmd.CommandType = CommandType.Text
            cmd.CommandText = SqlText_
            cmd.Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
            DataAdap.SelectCommand = cmd
            DataAdap.Fill(ds)
        Catch SQL_EXP As SqlClient.SqlException
            With Err_
                .ErrDesc = SQL_EXP.Message
                .ErrNumber = Err.Number & "/" & SQL_EXP.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_All"
            End With
            Throw
        Catch EXP As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_All"
            End With
            Throw
        Finally
            cmd.Dispose()
            DataAdap.Dispose()
            If Cnn.State = Data.ConnectionState.Open Then Cnn.Close()
        End Try
        Return ds.Tables(0)
    End Function

    ''' <summary>
    ''' Returns True when no other row of the current company has RowName equal to the given name or
    ''' to either converted form. RowID_ excludes the row being edited; for a new name, pass a RowID
    ''' that matches no row. On an exception the error goes to Err_ and the method returns False, so
    ''' a failure reads as "not unique".
    ''' </summary>
    Public Function IsUnique_RowName(ByVal RowName_ As String, _
                                        ByVal RowID_ As Long) As Boolean
        Dim RetVal As Boolean = False
        Dim Cnn As New SqlClient.SqlConnection(CnString)
        Dim cmd As New SqlClient.SqlCommand
        Try
            Dim SqlText_ As String = ""
            SqlText_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SqlText_ += "SELECT COUNT(*) " & vbCrLf
            SqlText_ += "FROM WH_InputDocHTypeAccounting A" & vbCrLf
            SqlText_ += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            ' The name is matched as given and also in the forms returned by Validating.GetFarsi
            ' and Validating.GetArabic, so a name that differs only in those forms still counts as
            ' a duplicate.
            SqlText_ += "AND ((A.RowName = @RowName)" & vbCrLf
            SqlText_ += "OR (A.RowName = @RowName_Farsi)" & vbCrLf
            SqlText_ += "OR (A.RowName = @RowName_Arabic))" & vbCrLf
            ' Leaving out the edited row's own RowID stops the check from flagging the row against
            ' itself when its name is unchanged.
            SqlText_ += "AND (A.RowID <> @RowID)" & vbCrLf
            SqlText_ += vbCrLf
            Cnn.Open()
            cmd.Connection = Cnn
            cmd.CommandTimeout = 2000
            cmd.CommandType = CommandType.Text
            cmd.CommandText = SqlText_
            With cmd
                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@RowName", RowName_)
                .Parameters.AddWithValue("@RowName_Farsi", WelmeviaLibrary.WelmeviaValidation.Validating.GetFarsi(RowName_))
                .Parameters.AddWithValue("@RowName_Arabic", WelmeviaLibrary.WelmeviaValidation.Validating.GetArabic(RowName_))
                .Parameters.AddWithValue("@RowID", RowID_)
                ' ExecuteScalar returns the COUNT(*), and GetNumericValue is given 0 as its
                ' default. A count of 0 means unique; e.g. a count of 1 gives False.
                If Convert.ToInt64(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(.ExecuteScalar, 0)) = 0 Then
                    RetVal = True
                Else
                    RetVal = False
                End If
            End With
        Catch SQL_EXP As SqlClient.SqlException
            With Err_
                .ErrDesc = SQL_EXP.Message
                .ErrNumber = Err.Number & "/" & SQL_EXP.ErrorCode
                .ErrRutine = ClassFullName_ & "IsUnique_RowName"
            End With
        Catch EXP As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "IsUnique_RowName"
            End With
        Finally
            cmd = Nothing
            ' Only the connection is closed here. The method returns RetVal after Finally, whether
            ' or not the query ran.
            If Cnn.State = Data.ConnectionState.Open Then Cnn.Close()
        End Try
        Return RetVal
    End Function

#End Region
End Class


#End Region
End Namespace
