Imports ERP_Common
Imports ERP_Common.PublicVariables

Imports System.Data.SqlClient

Imports WelmeviaLibrary
Imports WelmeviaLibrary.Common
Imports WelmeviaLibrary.WelmeviaSQL.SQL_Builder
Imports WelmeviaLibrary.Collection

Imports WelmeviaLibrary.WelmeviaValidation
Imports WelmeviaLibrary.WelmeviaValidation.Validating

Imports WelmeviaLibrary.FarsiDate
Namespace PRIVABEX
    ''' <summary>
    ''' Reads and writes rows of the AT_OrderDetails table, the numbered detail lines of an order.
    ''' Insert_, Update_ and Delete_ run on the Connection and Transaction the caller supplies, so
    ''' they can take part in a larger unit of work. The select and check methods open their own
    ''' short-lived connection from CnString and read with READ UNCOMMITTED, so they ignore that
    ''' transaction. Every method reports failures through the shared Err_ object. The write methods
    ''' and the numbering checks return a flag or a fallback value, while the two DataTable selects
    ''' also rethrow. Company and user stamps come from the global CurrentCompanyInfo_ and
    ''' CurrentUserInfo_.
    ''' </summary>
    Public Class AT_OrderDetails
        ''' <summary>
        ''' Prefix for the ErrRutine value recorded in Err_; each method appends its own name to it.
        ''' </summary>
        Private Const ClassFullName_ As String = "ERP_DatabaseLayer.PRIVABEX.AT_OrderDetails."
        Public Const TableName_ As String = "AT_OrderDetails"
        ''' <summary>
        ''' The constants below are the table's column names, used both as column lists for the SQL
        ''' builders and as names callers can use to read the returned DataTables.
        ''' </summary>
        Public Const RowID As String = "RowID"
        Public Const GN_Company_ID As String = "GN_Company_ID"
        Public Const AT_Order_ID As String = "AT_Order_ID"
        Public Const TypeName As String = "TypeName"
        Public Const RowNumber As String = "RowNumber"

        ''' <summary>
        ''' OrderDetailFDate holds the date as a Farsi-calendar string, and OrderDetailMDate holds
        ''' the same day converted to a Gregorian Date by FarsiDate.En_Date; Insert_ and Update_
        ''' always write both together.
        ''' </summary>
        Public Const OrderDetailFDate As String = "OrderDetailFDate"
        Public Const OrderDetailMDate As String = "OrderDetailMDate"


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
        ''' Used only by Insert_, Update_ and Delete_; the select and check methods open their own
        ''' connection instead.
        ''' </summary>
        Private Transaction_ As SqlTransaction
        Public Property Transaction() As SqlTransaction
            Get
                Return Transaction_
            End Get
            Set(ByVal value As SqlTransaction)
                Transaction_ = value
            End Set
        End Property

        Private Connection_ As SqlConnection
        Public Property Connection() As SqlConnection
            Get
                Return Connection_
            End Get
            Set(ByVal value As SqlConnection)
                Connection_ = value
            End Set
        End Property

#Region " Constructors "
        ''' <summary>
        ''' Gives the write methods a connection, and optionally a transaction, that belong to the
        ''' caller; this class never opens, commits or closes them.
        ''' </summary>
        Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
            Transaction_ = _Transaction
            Connection_ = _Connection
        End Sub

        ''' <summary>
        ''' Leaves Connection_ and Transaction_ as Nothing. A write made without setting the
        ''' Connection property fails inside ExecuteNonQuery; the failure is caught, recorded in
        ''' Err_, and the method returns False.
        ''' </summary>
        Public Sub New()
        End Sub
#End Region

#Region "Semi Raverand Query Functions"
        ''' <summary>
        ''' Adds one detail row and returns True only if ExecuteNonQuery completed. RowNumber_ is
        ''' written as given: get it from Get_New_RowNumber or check it with IsUnique_RowNumber
        ''' first.
        ''' </summary>
        Public Function Insert_(ByVal AT_Order_ID_ As Int64, ByVal RowNumber_ As Int64, ByVal TypeName_ As String, ByVal OrderDetailFDate_ As String, ByVal RowDesc_ As String, ByVal UniqueIdentifierValue_ As String) As Boolean

            Dim OK As Boolean = False
            Dim Cmd As New SqlCommand
            Try

                ' Converts the Farsi date string to a Gregorian Date. An unconvertible string
                ' throws here, before any SQL runs, and the method returns False.
                Dim OrderDetailMDate_ As Date = FarsiDate.En_Date(OrderDetailFDate_)

                ' The company, inserting user, insert date and insert time are taken from the
                ' current session, not from the caller.
                Dim CompanyID_ As Integer = CurrentCompanyInfo_.RowID
                Dim UserID_ As Integer = CurrentUserInfo_.RowID
                Dim FDateInsert_ As String = strFarsiDate
                Dim FTimeInsert_ As String = MyFormatTime()


                Dim ListColumnName As Object()

                ' Names and values are matched by position, so both arrays must stay in the same
                ' order and have the same length when a column is added.
                ListColumnName = New Object() {GN_Company_ID, AT_Order_ID, RowNumber, OrderDetailFDate, OrderDetailMDate, TypeName, RowDesc, InsertedBy, FDateInsert, FTimeInsert, UniqueIdentifierValue}
                Dim ListColumnValue = New Object() {CompanyID_, AT_Order_ID_, RowNumber_, OrderDetailFDate_, OrderDetailMDate_, TypeName_, RowDesc_, UserID_, FDateInsert_, FTimeInsert_, UniqueIdentifierValue_}
                ' Build_Insert_Command returns a new command that replaces the one created at the
                ' top; the built command is the one disposed in Finally.
                Cmd = Build_Insert_Command(TableName_, ListColumnName, ListColumnValue)
                Cmd.Connection = Connection_
                Cmd.Transaction = Transaction_
                Cmd.ExecuteNonQuery()
                OK = True

            Catch Ex As SqlException
                ' Errors are not rethrown. The caller sees only a False result and must read Err_
                ' for the message, number and routine.
                With Err_
                    .ErrDesc = Ex.Message
                    .ErrNumber = Err.Number & "/" & Ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Insert_"
                End With
            Catch Ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Insert_"
                End With
            Finally
                Cmd.Dispose()
            End Try

            Return OK
        End Function

        ''' <summary>
        ''' Rewrites the editable fields of the row with RowID_ and stamps the updating user, date
        ''' and time. Returns True only when at least one row matched; a missing RowID gives False
        ''' with no error set in Err_.
        ''' </summary>
        Public Function Update_(ByVal RowID_ As Int64, ByVal RowNumber_ As Int64, ByVal TypeName_ As String, ByVal OrderDetailFDate_ As String, ByVal RowDesc_ As String) As Boolean
            Dim OK As Boolean = False
            Dim Cmd As New SqlCommand
            Try

                Dim OrderDetailMDate_ As Date = FarsiDate.En_Date(OrderDetailFDate_)

                Dim LastUpdatedBy_ As Integer = CurrentUserInfo_.RowID
                Dim FDateUpdate_ As String = strFarsiDate
                Dim FTimeUpdate_ As String = MyFormatTime()
                ' These two values carry a marker prefix before SQL text and are passed to
                ' Build_Update_Command instead of .NET values. The text after the marker reads the
                ' server clock and adds one to the row's stored version on the server.
                Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
                Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

                Dim ListColumnName As Object()
                Dim ListColumnValue As Object()

                ' Positional pairing again: the tenth name, RowUpdateVersion, goes with the tenth
                ' value, RowUpdateVersion_.
                ListColumnName = New Object() {RowNumber, OrderDetailFDate, OrderDetailMDate, TypeName, RowDesc, UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime, RowUpdateVersion}
                ListColumnValue = New Object() {RowNumber_, OrderDetailFDate_, OrderDetailMDate_, TypeName_, RowDesc_, LastUpdatedBy_, FDateUpdate_, FTimeUpdate_, UpdateServerDateTime_, RowUpdateVersion_}



                ' The filter text refers to @RowID, so that parameter must be added to the built
                ' command before it runs.
                Cmd = Build_Update_Command(TableName_, ListColumnName, ListColumnValue, "(RowID = @RowID)")
                Cmd.Connection = Connection_
                Cmd.Transaction = Transaction_

                Cmd.Parameters.AddWithValue("@RowID", RowID_)

                If Cmd.ExecuteNonQuery() > 0 Then
                    OK = True
                End If

            Catch Ex As SqlException
                With Err_
                    .ErrDesc = Ex.Message
                    .ErrNumber = Err.Number & "/" & Ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Update_"
                End With
            Catch Ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Update_"
                End With
            Finally
                Cmd.Dispose()
            End Try

            Return OK
        End Function

        ''' <summary>
        ''' Deletes the row whose RowID equals RowID_ through the caller's connection and
        ''' transaction. Returns False both when no row matched and when an error was caught.
        ''' </summary>
        Public Function Delete_(ByVal RowID_ As Int64) As Boolean
            Dim OK As Boolean = False
            Dim Cmd As New SqlCommand
            Try
                ' A single name/value pair, so the delete condition is RowID alone, with no
                ' company check.
                Dim ListColumnName As Object() = New Object() {RowID}
                Dim ListColumnValue = New Object() {RowID_}


                Cmd = Build_Delete_Command(TableName_, ListColumnName, ListColumnValue)
                Cmd.Connection = Connection_
                Cmd.Transaction = Transaction_
                If Cmd.ExecuteNonQuery > 0 Then
                    OK = True
                End If

            Catch Ex As SqlException
                With Err_
                    .ErrDesc = Ex.Message
                    .ErrNumber = Err.Number & "/" & Ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Delete_"
                End With
            Catch Ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Delete_"
                End With
            Finally
                Cmd.Dispose()
            End Try

            Return OK
        End Function

#End Region

#Region "Raverand  Select Functions"
        ''' <summary>
        ''' Loads the full row for RowID_ on a fresh connection. It returns an empty table when the
        ''' RowID does not exist. Unlike the write methods, it records the error and then rethrows
        ''' it, so callers such as CanEdit and CanDelete can receive exceptions.
        ''' </summary>
        Public Function Select_By_RowID(ByVal RowID_ As Int64) As DataTable
            Dim DS As New DataSet
            Dim Da As New SqlDataAdapter
            Dim Cn As New SqlConnection(CnString)
            Dim Cmd As New SqlCommand
            Try
                Cn.Open()
                Cmd = Build_SelectAll_Command(TableName_, "RowID = @RowID")
                Cmd.Connection = Cn
                Cmd.Parameters.AddWithValue("@RowID", RowID_)
                Da.SelectCommand = Cmd
                ' Fill places the result in DS.Tables(0), which is returned after the connection
                ' is closed in Finally.
                Da.Fill(DS)

            Catch Ex As SqlException
                With Err_
                    .ErrDesc = Ex.Message
                    .ErrNumber = Err.Number & "/" & Ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Select_By_RowID"
                End With
                Throw
            Catch Ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Select_By_RowID"
                End With
                Throw
            Finally
                Cmd.Dispose()
                Da.Dispose()
                If Cn.State = System.Data.ConnectionState.Open Then Cn.Close()
            End Try

            Return DS.Tables(0)
        End Function

        ''' <summary>
        ''' Returns the detail rows of one order for the current company, plus the names of the
        ''' users who inserted and last updated each row. Where_ and SortFileds_ are pasted verbatim
        ''' into the SQL text, so they must be valid SQL fragments. Where_ must start with AND, or
        ''' be empty, because it follows WHERE (1=1).
        ''' </summary>
        Public Function Select_All(ByVal IsActive_ As Enums.IsActive, ByVal AT_Order_ID_ As Int64, ByVal Where_ As String, ByVal SortFileds_ As String) As DataTable
            Dim DS As New DataSet
            Dim Da As New SqlDataAdapter
            Dim Cn As New SqlConnection(CnString)

            Dim Cmd As New SqlCommand
            Dim Str_IsActive As String = ""

            Try
                '-----------------------------------------------
                Select Case IsActive_
                    Case Enums.IsActive.All
                        Str_IsActive = ""
                    Case Enums.IsActive.Active
                        Str_IsActive = "and (A.IsActive=1)"
                    Case Enums.IsActive.InActive
                        Str_IsActive = "and (A.IsActive=0)"
                End Select
                '-----------------------------------------------

                Dim Str_Select As String = ""
                ' LEFT JOINs keep rows whose InsertedBy or UpdatedBy has no matching user; the _N
                ' name columns are then NULL.
                Str_Select &= "SELECT A.*" & vbCrLf
                Str_Select &= ",U1.RowName AS InsertedBy_N" & vbCrLf
                Str_Select &= ",U2.RowName AS UpdatedBy_N" & vbCrLf
                Str_Select &= "FROM AT_OrderDetails A " & vbCrLf
                Str_Select &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
                Str_Select &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
                Str_Select &= "WHERE (1=1)" & vbCrLf
                Str_Select &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                Str_Select &= "AND (A.AT_Order_ID = @AT_Order_ID)" & vbCrLf
                Str_Select &= Str_IsActive & vbCrLf

                Dim Str_Cmd As String = ""
                Str_Cmd &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                ' The inner query is wrapped as derived table Q, so Where_ and ORDER BY can use
                ' the computed columns InsertedBy_N and UpdatedBy_N. Example: order 5, Active,
                ' Where_ "AND RowNumber > 2" and sort "RowNumber" return the active rows of order
                ' 5 numbered above 2, in ascending order.
                Str_Cmd &= "SELECT * FROM " & vbCrLf
                Str_Cmd &= "(" & Str_Select & ")Q" & vbCrLf
                Str_Cmd &= "WHERE (1=1) " & vbCrLf
                Str_Cmd &= Where_ & vbCrLf

                ' A Nothing SortFileds_ throws on Trim; that error is recorded and rethrown. Pass
                ' an empty string for no ordering.
                If SortFileds_.Trim.Length > 0 Then
                    Str_Cmd &= "ORDER BY " & SortFileds_ & vbCrLf
                Else
                    Str_Cmd &= vbCrLf
                End If
                Str_Cmd &= vbCrLf

                Cn.Open()

                With Cmd
                    .Connection = Cn
                    .CommandType = CommandType.Text
                    .CommandText = Str_Cmd
                    With .Parameters
                        .AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                        .AddWithValue("@AT_Order_ID", AT_Order_ID_)
                    End With
                End With

                Da.SelectCommand = Cmd
                Da.Fill(DS)

            Catch Ex As SqlException
                With Err_
                    .ErrDesc = Ex.Message
                    .ErrNumber = Err.Number & "/" & Ex.ErrorCode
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
                Cmd.Dispose()
                Da.Dispose()
                If Cn.State = System.Data.ConnectionState.Open Then Cn.Close()
            End Try

            Return DS.Tables(0)
        End Function


        ''' <summary>
        ''' Proposes the next RowNumber for an order: the highest existing number plus one, or 1 for
        ''' an order with no rows, because ISNULL turns the empty MAX into 0. Example: rows numbered
        ''' 1, 2 and 5 give 6. The number is not reserved, so a row inserted elsewhere before this
        ''' caller's insert can take it.
        ''' </summary>
        Public Function Get_New_RowNumber(ByVal AT_Order_ID_ As Int64) As Int64
            Dim Output As Int64 = -1
            Dim Cn As New SqlConnection(CnString)
            Dim Cmd As New SqlCommand
            Try
                '-----------------------------------------------
                Dim Str_Cmd As String = ""
                Str_Cmd &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                Str_Cmd &= "SELECT ISNULL(MAX(A.RowNumber),0) + 1" & vbCrLf
                Str_Cmd &= "FROM AT_OrderDetails A" & vbCrLf
                Str_Cmd &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                Str_Cmd &= "AND (A.AT_Order_ID = @AT_Order_ID)" & vbCrLf
                Str_Cmd &= vbCrLf

                '-----------------------------------------------
                Cn.Open()
                With Cmd
                    .Connection = Cn
                    .CommandTimeout = 2000
                    .CommandType = CommandType.Text
                    .CommandText = Str_Cmd

                    With .Parameters
                        .AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                        .AddWithValue("@AT_Order_ID", AT_Order_ID_)
                    End With

                End With
                ' -1 is returned when an exception is caught, and -1 is the fallback passed to
                ' GetNumericValue for the scalar.
                Output = CType(GetNumericValue(Cmd.ExecuteScalar(), -1), Int64)
                '---------------------------------------------
            Catch Ex As SqlException
                With Err_
                    .ErrDesc = Ex.Message
                    .ErrNumber = Err.Number & "/" & Ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Get_New_RowNumber"
                End With
            Catch Ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Get_New_RowNumber"
                End With
            Finally
                Cmd = Nothing
                If Cn.State = System.Data.ConnectionState.Open Then Cn.Close()
            End Try
            Return Output
        End Function

        ''' <summary>
        ''' Returns True when no other row of the same company and order uses RowNumber_. Excluding
        ''' RowID_ lets an edited row keep its own number. For a new row, pass a RowID that no
        ''' existing row has.
        ''' </summary>
        Public Function IsUnique_RowNumber(ByVal RowNumber_ As Int64, ByVal AT_Order_ID_ As Int64, ByVal RowID_ As Int64) As Boolean
            Dim Output As Boolean = False
            Dim Cn As New SqlConnection(CnString)
            Dim Cmd As New SqlCommand
            Dim Temp As Int64 = 0

            ' Output starts as False, so a caught error makes the number look already taken rather
            ' than free.
            Try
                '-----------------------------------------------
                Dim Str_Cmd As String = ""
                Str_Cmd &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                Str_Cmd &= "SELECT COUNT(*) " & vbCrLf
                Str_Cmd &= "FROM AT_OrderDetails A" & vbCrLf
                Str_Cmd &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                Str_Cmd &= "AND (A.RowNumber = @RowNumber)" & vbCrLf
                Str_Cmd &= "AND (A.AT_Order_ID = @AT_Order_ID)" & vbCrLf
                Str_Cmd &= "AND (A.RowID <> @RowID)" & vbCrLf
                Str_Cmd &= vbCrLf

                '-----------------------------------------------
                Cn.Open()
                With Cmd
                    .Connection = Cn
                    .CommandTimeout = 2000
                    .CommandType = CommandType.Text
                    .CommandText = Str_Cmd

                    With .Parameters
                        .AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                        .AddWithValue("@RowNumber", RowNumber_)
                        .AddWithValue("@AT_Order_ID", AT_Order_ID_)
                        .AddWithValue("@RowID", RowID_)
                    End With

                End With
                '---------------------------------------------
                Temp = CType(GetNumericValue(Cmd.ExecuteScalar(), 0), Int64)
                ' Any count above zero, for example a duplicate left by an earlier insert, means
                ' the number is already used.
                If Temp = 0 Then
                    Output = True
                Else
                    Output = False
                End If
                '---------------------------------------------
            Catch Ex As SqlException
                With Err_
                    .ErrDesc = Ex.Message
                    .ErrNumber = Err.Number & "/" & Ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "IsUnique_RowNumber"
                End With
            Catch Ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "IsUnique_RowNumber"
                End With
            Finally
                Cmd = Nothing
                If Cn.State = System.Data.ConnectionState.Open Then Cn.Close()
            End Try
            Return Output
        End Function

        ''' <summary>
        ''' Looks up which order a detail row belongs to. The lookup has no company filter. Returns
        ''' -1 when an exception is caught.
        ''' </summary>
        Public Function Get_AT_Order_ID(ByVal RowID_ As Int64) As Int64
            Dim Output As Int64 = -1
            Dim Cn As New SqlConnection(CnString)
            Dim Cmd As New SqlCommand
            Try
                '-----------------------------------------------
                Dim Str_Cmd As String = ""
                Str_Cmd &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                Str_Cmd &= "SELECT A.AT_Order_ID " & vbCrLf
                Str_Cmd &= "FROM AT_OrderDetails A" & vbCrLf
                Str_Cmd &= "WHERE (A.RowID = @RowID)" & vbCrLf
                Str_Cmd &= vbCrLf

                '-----------------------------------------------
                Cn.Open()
                With Cmd
                    .Connection = Cn
                    .CommandTimeout = 2000
                    .CommandType = CommandType.Text
                    .CommandText = Str_Cmd
                    .Parameters.AddWithValue("@RowID", RowID_)
                End With
                Output = CType(GetNumericValue(Cmd.ExecuteScalar(), -1), Int64)
                '---------------------------------------------
            Catch Ex As SqlException
                With Err_
                    .ErrDesc = Ex.Message
                    .ErrNumber = Err.Number & "/" & Ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Get_RowCode"
                End With
            Catch Ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Get_RowCode"
                End With
            Finally
                Cmd = Nothing
                If Cn.State = System.Data.ConnectionState.Open Then Cn.Close()
            End Try
            Return Output
        End Function

        ''' <summary>
        ''' Allows editing only when the row still exists, judged by Select_By_RowID. When
        ''' IsShowErrMsg_ is True, a refusal is shown through Err_.MsgErr. Exceptions from
        ''' Select_By_RowID are not caught here.
        ''' </summary>
        Public Function CanEdit(ByVal RowID_ As Int64, ByVal IsShowErrMsg_ As Boolean) As Boolean
            Dim flag As Boolean = False

            ' Clears Err_ first, so that a message left by an earlier call is not shown or read as
            ' this call's result.
            Err_.ClearErr()

            If Select_By_RowID(RowID_).Rows.Count = 0 Then
                Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
            Else
                flag = True
            End If

            If flag = False And IsShowErrMsg_ = True Then Err_.MsgErr()

            Return flag
        End Function

        ''' <summary>
        ''' Same existence check as CanEdit, with a deletion message. No other condition is checked
        ''' before Delete_.
        ''' </summary>
        Public Function CanDelete(ByVal RowID_ As Int64, ByVal IsShowErrMsg_ As Boolean) As Boolean
            Dim flag As Boolean = False


            Err_.ClearErr()

            If Select_By_RowID(RowID_).Rows.Count = 0 Then
                Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
            Else
                flag = True
            End If


            ' The message is shown only on refusal and only when the caller asks for it; otherwise
            ' the message stays in Err_.ErrDesc for the caller to read.
            If flag = False And IsShowErrMsg_ = True Then Err_.MsgErr()

            Return flag
        End Function
#End Region


    End Class
End Namespace
