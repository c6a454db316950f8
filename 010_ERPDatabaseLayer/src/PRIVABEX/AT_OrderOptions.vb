Imports ERP_Common

Namespace PRIVABEX
''' <summary>
''' Gives typed access to rows of the AT_OrderOptions table. Insert_, Update_ and both deletes run
''' on the caller-supplied Connection_ and Transaction_, while Select_By_RowID and Select_All each
''' open and close their own connection from PublicVariables.CnString.
''' </summary>
Public Class AT_OrderOptions
    ''' <summary>
    ''' Prefixed to the method name and stored in PublicVariables.Err_.ErrRutine, so a recorded
    ''' error names the routine that failed, for example
    ''' "ERP_DatabaseLayer.PRIVABEX.AT_OrderOptions.Insert_".
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.PRIVABEX.AT_OrderOptions."
    Public Const TableName_ As String = "AT_OrderOptions"


    ''' <summary>
    ''' Column-name constants. The write methods pass them in Fields_ arrays that SQL_Builder pairs
    ''' by position with the Values_ arrays, so a rename here changes the column a value is written
    ''' to.
    ''' </summary>
    Public Const RowID As String = "RowID"
    Public Const GN_Company_ID As String = "GN_Company_ID"
    Public Const AT_Order_ID As String = "AT_Order_ID"
    Public Const AT_OrderOptionType_ID As String = "AT_OrderOptionType_ID"
    Public Const IsCheck As String = "IsCheck"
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
    ''' Only Insert_, Update_, Delete_ and Delete_By_AT_Order_ID use these two fields, and they
    ''' attach them to every command unchanged. The select methods ignore them, so their reads run
    ''' outside this transaction.
    ''' </summary>
    Private Transaction_ As System.Data.SqlClient.SqlTransaction
    Private Connection_ As System.Data.SqlClient.SqlConnection

    Public Property Transaction() As System.Data.SqlClient.SqlTransaction
        Get
            Return Transaction_
        End Get
        Set(ByVal value As System.Data.SqlClient.SqlTransaction)
            Transaction_ = value
        End Set
    End Property

    Public Property Connection() As System.Data.SqlClient.SqlConnection
        Get
            Return Connection_
        End Get
        Set(ByVal value As System.Data.SqlClient.SqlConnection)
            Connection_ = value
        End Set
    End Property


    ''' <summary>
    ''' Use this overload when the writes must join an existing transaction. The class stores both
    ''' references but never opens, commits or closes them, so the caller keeps ownership.
    ''' </summary>
    Public Sub New(ByVal _Transaction As SqlClient.SqlTransaction, ByVal _Connection As SqlClient.SqlConnection)
        Me.Transaction_ = _Transaction
        Me.Connection_ = _Connection
    End Sub

    ''' <summary>
    ''' Leaves Connection_ and Transaction_ as Nothing. Set the Connection property before calling
    ''' any write method. Only the select and Can* methods work without it.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Returns False on any exception and records the details in PublicVariables.Err_ instead of
    ''' rethrowing, so callers must check the result and read Err_ for the reason.
    ''' </summary>
    Public Function Insert_(ByVal AT_Order_ID_ As Int64, ByVal AT_OrderOptionType_ID_ As Int64, ByVal IsCheck_ As Boolean, ByVal RowDesc_ As String, ByVal UniqueIdentifierValue_ As String) As Boolean
        Insert_ = False
        Dim Sql_ As New SqlClient.SqlCommand
        Try
            ' The company, the inserting user and the insert date and time come from global
            ' session state and the library clock, not from the caller. The current company's
            ' RowID is what Select_All later filters on.
            Dim GN_Company_ID_ As Integer = PublicVariables.CurrentCompanyInfo_.RowID
            Dim InsertedBy_ As Integer = PublicVariables.CurrentUserInfo_.RowID
            Dim FDateInsert_ As String = WelmeviaLibrary.FarsiDate.strFarsiDate
            Dim FTimeInsert_ As String = WelmeviaLibrary.Common.Common.MyFormatTime
            ' Nine column names matched one-to-one with the nine values on the next line. Adding a
            ' column means appending to both arrays at the same position.
            Dim Fields_() As Object = {GN_Company_ID, AT_Order_ID, AT_OrderOptionType_ID, IsCheck, RowDesc, InsertedBy, FDateInsert, FTimeInsert, UniqueIdentifierValue}
            Dim Values_() As Object = {GN_Company_ID_, AT_Order_ID_, AT_OrderOptionType_ID_, IsCheck_, RowDesc_, InsertedBy_, FDateInsert_, FTimeInsert_, UniqueIdentifierValue_}
            Sql_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Insert_Command(TableName_, Fields_, Values_)
            Sql_.Connection = Connection_
            Sql_.Transaction = Transaction_
            ' The method reports success once no exception is raised. The affected row count is
            ' not checked, unlike Update_ and the deletes.
            Sql_.ExecuteNonQuery()
            Insert_ = True
        Catch ex As SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            ' Combines the VB Err.Number with the SqlException's ErrorCode into one "number/code"
            ' string.
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Insert_"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Insert_"
        Finally
            ' Disposes the command returned by the builder, which replaced the one created on the
            ' Dim line.
            Sql_.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Updates IsCheck, RowDesc and IsActive of one row by RowID and stamps the updater and the
    ''' update date and time. Returns True only when at least one row was affected.
    ''' </summary>
    Public Function Update_(ByVal RowID_ As Int64, ByVal IsCheck_ As Boolean, ByVal RowDesc_ As String, ByVal IsActive_ As Boolean) As Boolean
        Update_ = False
        Dim Sql_ As New SqlClient.SqlCommand
        Try
            Dim UpdatedBy_ As Integer = PublicVariables.CurrentUserInfo_.RowID
            Dim FDateUpdate_ As String = WelmeviaLibrary.FarsiDate.strFarsiDate
            Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime
            ' These two values carry the "<<Sql_Keyword>>" marker ahead of a SQL expression. They
            ' go to Build_Update_Command as the values for UpdateServerDateTime and
            ' RowUpdateVersion.
            Dim agar_dar_data_center_mizashti_harif_get_date__Insert_mikardi As String = "<<Sql_Keyword>> GETDATE() "
            Dim agar_dar_data_center_mizashti_harif_get_date__Update_mikardi As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "
            Dim Fields_() As Object = {IsActive, IsCheck, RowDesc, UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime, RowUpdateVersion}
            Dim Values_() As Object = {IsActive_, IsCheck_, RowDesc_, UpdatedBy_, FDateUpdate_, FTimeUpdate_, agar_dar_data_center_mizashti_harif_get_date__Insert_mikardi, agar_dar_data_center_mizashti_harif_get_date__Update_mikardi}
            ' The WHERE text names @RowID, so the parameter added below must keep that exact name.
            Sql_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, Fields_, Values_, "(RowID = @RowID)")
            Sql_.Connection = Connection_
            Sql_.Transaction = Transaction_
            Sql_.Parameters.AddWithValue("@RowID", RowID_)
            ' A RowID that matches nothing affects zero rows. The method then returns False
            ' without writing anything to PublicVariables.Err_.
            If Sql_.ExecuteNonQuery > 0 Then
                Return True
            End If
        Catch ex As SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_"
        Finally
            Sql_.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Deletes by the single RowID field and returns True only when at least one row was removed. A
    ''' missing row gives False with no recorded error.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Int64) As Boolean
        Delete_ = False
        Dim Sql_ As New SqlClient.SqlCommand
        Try
            Dim Fields_() As Object = {RowID}
            Dim Values_() As Object = {RowID_}
            Sql_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Delete_Command(TableName_, Fields_, Values_)
            Sql_.Connection = Connection_
            Sql_.Transaction = Transaction_
            If Sql_.ExecuteNonQuery > 0 Then
                Return True
            End If
        Catch ex As SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Delete_"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Delete_"
        Finally
            Sql_.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Removes every option row of one order through the AT_Order_ID column. An order with no
    ''' options returns False even though nothing failed.
    ''' </summary>
    Public Function Delete_By_AT_Order_ID(ByVal AT_Order_ID_ As Int64) As Boolean
        Delete_By_AT_Order_ID = False
        Dim Sql_ As New SqlClient.SqlCommand
        Try
            Dim Fields_() As Object = {AT_Order_ID}
            Dim Values_() As Object = {AT_Order_ID_}
            Sql_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Delete_Command(TableName_, Fields_, Values_)
            Sql_.Connection = Connection_
            Sql_.Transaction = Transaction_
            If Sql_.ExecuteNonQuery > 0 Then
                Return True
            End If
        Catch ex As SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Delete_By_AT_Order_ID"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Delete_By_AT_Order_ID"
        Finally
            Sql_.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Opens a private connection on each call, so it never sees or joins Transaction_. Unlike the
    ''' write methods, it rethrows errors after recording them in Err_.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Int64) As DataTable
        Dim Ds_ As New DataSet
        Dim DA_ As New SqlClient.SqlDataAdapter
        Dim Cn_ As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Sql_ As New SqlClient.SqlCommand
        Try
            Cn_.Open()
            ' Filtered only by RowID, with no company condition. A row of any company is returned,
            ' and an unknown RowID yields an empty table.
            Sql_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
            Sql_.Connection = Cn_
            Sql_.Parameters.AddWithValue("@RowID", RowID_)
            DA_.SelectCommand = Sql_
            DA_.Fill(Ds_)
        Catch ex As SqlClient.SqlException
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
            Sql_.Dispose()
            DA_.Dispose()
            ' The connection is closed in Finally, so it is released whether Fill succeeded or
            ' threw.
            If Cn_.State = ConnectionState.Open Then Cn_.Close()
        End Try
        Return Ds_.Tables(0)
    End Function

    ''' <summary>
    ''' Returns the options of one order for the current company. Each row carries A.* plus three
    ''' looked-up names: AT_OrderOptionType_ID_N, InsertedBy_N and UpdatedBy_N.
    ''' </summary>
    Public Function Select_All(ByVal IsActive_ As ERP_Common.Enums.IsActive, ByVal AT_Order_ID_ As Int64, ByVal Where_ As String, ByVal SortFileds_ As String) As DataTable
        Dim Ds_ As New DataSet
        Dim DA_ As New SqlClient.SqlDataAdapter
        Dim Cn_ As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Sql_ As New SqlClient.SqlCommand
        Try
            'موجود  IsActive_ بدست آوردن شرط فعال یا غیرفعال رکوردها بر اساس ذخیره سازی آن در متغیر
            'و اضافه نمودن این شرط به جمله پرس و جو
            'اگر متغیر مورد آزمون خالی باشد، پیش فرض برای فیلد هایی که دارای خاصیت فعال و غیرفعال هستند در نظر گرفته می شود
            Dim ActivHistoryStr_ As String = ""

            ' Maps the enum to an extra filter: All adds nothing, Active adds "and
            ' (A.IsActive=1)", NonActive adds "and (A.IsActive=0)". Any other value leaves the
            ' string empty and so acts like All.
            Select Case IsActive_
                Case ERP_Common.Enums.IsActive.All
                    ActivHistoryStr_ = ""
                Case ERP_Common.Enums.IsActive.Active
                    ActivHistoryStr_ = "and (A.IsActive=1)"
                Case ERP_Common.Enums.IsActive.NonActive
                    ActivHistoryStr_ = "and (A.IsActive=0)"
            End Select

            Dim Select_Part_Str As String = ""
            Select_Part_Str &= "SELECT A.*" & vbNewLine
            Select_Part_Str &= ",OOT.RowName AS AT_OrderOptionType_ID_N" & vbNewLine
            Select_Part_Str &= ",U1.RowName AS InsertedBy_N" & vbNewLine
            Select_Part_Str &= ",U2.RowName AS UpdatedBy_N" & vbNewLine
            Select_Part_Str &= "FROM AT_OrderOptions A " & vbNewLine
            ' LEFT JOINs keep an option row even when its type or user row is missing, with the
            ' matching _N column returned as NULL.
            Select_Part_Str &= "LEFT JOIN AT_OrderOptionType OOT ON A.AT_OrderOptionType_ID = OOT.RowID" & vbNewLine
            Select_Part_Str &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbNewLine
            Select_Part_Str &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbNewLine
            ' "(1=1)" lets every following condition begin with AND regardless of which ones are
            ' present.
            Select_Part_Str &= "WHERE (1=1)" & vbNewLine
            Select_Part_Str &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            Select_Part_Str &= "AND (A.AT_Order_ID = @AT_Order_ID)" & vbNewLine
            Select_Part_Str &= ActivHistoryStr_ & vbNewLine

            Dim SqlStr_ As String = ""
            ' Sets the session's isolation level, so this read does not wait for locks held by
            ' other transactions and can return rows they have not yet committed.
            SqlStr_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            SqlStr_ &= "SELECT * FROM " & vbNewLine
            ' Wrapping the inner query as Q lets Where_ and SortFileds_ refer to the alias
            ' columns, such as AT_OrderOptionType_ID_N, by name.
            SqlStr_ &= "(" & Select_Part_Str & ")Q" & vbNewLine
            SqlStr_ &= "WHERE (1=1) " & vbNewLine
            ' Where_ is appended as raw text after "WHERE (1=1)", so a non-empty value must begin
            ' with AND or OR, for example "AND IsCheck = 1". An empty string adds no filter.
            SqlStr_ &= Where_ & vbNewLine
            ' SortFileds_ must not be Nothing, because Trim is called on it. A blank value omits
            ' ORDER BY, and the row order is then not specified.
            If SortFileds_.Trim.Length > 0 Then
                SqlStr_ &= "ORDER BY " & SortFileds_ & vbNewLine
            Else
                SqlStr_ &= "" & vbNewLine
            End If
            SqlStr_ &= "" & vbNewLine

            Cn_.Open()
            Sql_.Connection = Cn_
            Sql_.CommandType = CommandType.Text
            Sql_.CommandText = SqlStr_

            With Sql_
                ' Company and order are bound as parameters, while Where_ and SortFileds_ are
                ' concatenated into the SQL text.
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@AT_Order_ID", AT_Order_ID_)
            End With

            DA_.SelectCommand = Sql_
            DA_.Fill(Ds_)
        Catch ex As SqlClient.SqlException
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
            Sql_.Dispose()
            DA_.Dispose()
            If Cn_.State = ConnectionState.Open Then Cn_.Close()
        End Try
        Return Ds_.Tables(0)
    End Function


    ''' <summary>
    ''' Clears Err_ first so a stale message cannot appear. Returns True only if Select_By_RowID
    ''' finds the row. An error raised by that call propagates to the caller.
    ''' </summary>
    Public Function CanEdit(ByVal RowID_ As Int64, ByVal IsShowErrMsg_ As Boolean) As Boolean
        CanEdit = False
        PublicVariables.Err_.ClearErr()
        Dim IS_Exist_ As Boolean = (Select_By_RowID(RowID_).Rows.Count > 0)
        If IS_Exist_ = False Then
            PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
        Else
            CanEdit = True
        End If
        ' Only a failed check with IsShowErrMsg_ set shows the stored Persian message through
        ' MsgErr. Otherwise the caller reads Err_.ErrDesc itself.
        If CanEdit = False And IsShowErrMsg_ = True Then
            PublicVariables.Err_.MsgErr()
        End If
    End Function

    ''' <summary>
    ''' Runs the same existence check as CanEdit with a delete-specific message. It does not look
    ''' for rows elsewhere that refer to this one.
    ''' </summary>
    Public Function CanDelete(ByVal RowID_ As Int64, ByVal IsShowErrMsg_ As Boolean) As Boolean
        CanDelete = False
        ERP_Common.PublicVariables.Err_.ClearErr()
        Dim IS_Exist_ As Boolean = (Select_By_RowID(RowID_).Rows.Count > 0)
        If IS_Exist_ = False Then
            ERP_Common.PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
        Else
            CanDelete = True
        End If
        If CanDelete = False And IsShowErrMsg_ = True Then
            ERP_Common.PublicVariables.Err_.MsgErr()
        End If
    End Function
End Class
End Namespace
