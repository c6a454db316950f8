Imports System.Data.SqlClient
Imports ERP_Common
Imports WelmeviaLibrary
Imports ERP_Common.PublicVariables
Imports ERP_Common.Common.Common
Imports WelmeviaLibrary.WelmeviaValidation
Imports WelmeviaLibrary.WelmeviaSQL
Imports WelmeviaLibrary.Common
Namespace Taxi
''' <summary>
''' Reads and writes rows of the TX_Car table for the company held in CurrentCompanyInfo_. Insert_,
''' Update_ and Delete_ run on the Connection_ and Transaction_ that the caller supplies, so several
''' writes can share one transaction. Select_By_RowID, Select_All and IsUnique_RowCode each open
''' their own connection from CnString, so they do not run inside that transaction. Every method
''' records failures in the shared Err_ object under ClassFullName_ plus the method name. The write
''' methods and IsUnique_RowCode then return False, while the select methods rethrow. CanEdit and
''' CanDelete are built on Select_By_RowID and only check that the row still exists.
''' </summary>
Public Class TX_Car
    ''' <summary>
    ''' Prefix joined to a method name to fill Err_.ErrRutine, so a logged error shows which member
    ''' of this class raised it.
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Taxi.TX_Car."
    ''' <summary>
    ''' Used both to build SQL text by hand and as the table argument to the SQL_Builder calls.
    ''' </summary>
    Public Const TableName_ As String = "TX_Car"                                                    'نام جدول
    ''' <summary>
    ''' Each of these column-name constants serves as a SQL identifier and, with "@" in front, as
    ''' the matching parameter name. Renaming one changes both uses at once.
    ''' </summary>
    Public Const RowID As String = "RowID"                                                          'شناسه
    Public Const GN_Company_ID As String = "GN_Company_ID"                                          'شناسه
    Public Const RowCode As String = "RowCode"                                                      'کد شناسایی
    Public Const RowCodeSort As String = "RowCodeSort"                                              'کد شناسایی جهت مرتب سازی
    Public Const ProductionYear As String = "ProductionYear"                                        'سال ساخت
    Public Const ChassisNo As String = "ChassisNo"                                                  'شماره شاسی
    Public Const EngineNo As String = "EngineNo"                                                    'شماره موتور
    Public Const VinNo As String = "VinNo"                                                          'شماره وی ان
    Public Const StripColor As String = "StripColor"                                                'رنگ نوار
    Public Const CarColor As String = "CarColor"                                                    'رنگ بدنه
    Public Const SystemAndType As String = "SystemAndType"                                          'سیستم و تیپ
    Public Const FuelType As String = "FuelType"                                                    'نوع سوخت
    Public Const IsActive As String = "IsActive"                                                    'آیا فعال است
    Public Const RowDesc As String = "RowDesc"                                                      'شرح سطر
    Public Const InsertedBy As String = "InsertedBy"                                                'اضافه شده توسط
    Public Const UpdatedBy As String = "UpdatedBy"                                                  'ویرایش شده توسط
    Public Const FDateInsert As String = "FDateInsert"                                              'تاریخ اضافه شدن سطر
    Public Const FDateUpdate As String = "FDateUpdate"                                              'تاریخ آخرین ویرایش سطر
    Public Const FTimeInsert As String = "FTimeInsert"                                              'زمان اضافه شده سطر
    Public Const FTimeUpdate As String = "FTimeUpdate"                                              'زمان آخرین ویرایش سطر
    Public Const InsertServerDateTime As String = "InsertServerDateTime"                            'زمان افزوده شدن رکورد بر اساس زمان سرور سطر
    Public Const UpdateServerDateTime As String = "UpdateServerDateTime"                            'زمان آخرین به روز رسانی سطر بر اساس زمان سرور
    Public Const RowUpdateVersion As String = "RowUpdateVersion"                                    'شماره آخرین به روز رسان ردیف
    Public Const UniqueIdentifierValue As String = "UniqueIdentifierValue"                          'شناسه یکتا کد گذاری شده
    ' Names of the columns that Select_All adds to the car's own columns.
    Public Const TX_CarDriverPrimary_N As String = "TX_CarDriverPrimary_N"
    Public Const InsertedBy_N As String = "InsertedBy_N"
    Public Const UpdatedBy_N As String = "UpdatedBy_N"
    ''' <summary>
    ''' Only Insert_, Update_ and Delete_ read this value. When it is Nothing, their commands run
    ''' without a transaction on Connection_.
    ''' </summary>
    Public Property Transaction() As SqlTransaction
        Get
            Return Transaction_
        End Get
        Set(ByVal value As SqlTransaction)
            Transaction_ = value
        End Set
    End Property
    ''' <summary>
    ''' Must hold an open connection before a write method is called. The write methods never open
    ''' or close it, so its lifetime belongs to the caller.
    ''' </summary>
    Public Property Connection() As SqlConnection
        Get
            Return Connection_
        End Get
        Set(ByVal value As SqlConnection)
            Connection_ = value
        End Set
    End Property
    Private Transaction_ As SqlTransaction
    Private Connection_ As SqlConnection
    'Transaction must be first parameter
    Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub
    ''' <summary>
    ''' Leaves both fields Nothing. Set Connection, and Transaction if one is needed, before calling
    ''' any write method.
    ''' </summary>
    Public Sub New()
    End Sub


    ''' <summary>
    ''' Returns True once the command has executed and False if anything threw. On False, the cause
    ''' is in Err_. IsActive, RowUpdateVersion and the server-time columns are left out of the
    ''' column list, so the new row gets whatever the table itself supplies for them.
    ''' </summary>
    Public Function Insert_(ByVal RowCode_ As String, _
                            ByVal ProductionYear_ As String, _
                            ByVal ChassisNo_ As String, _
                            ByVal EngineNo_ As String, _
                            ByVal VinNo_ As String, _
                            ByVal StripColor_ As String, _
                            ByVal CarColor_ As String, _
                            ByVal SystemAndType_ As String, _
                            ByVal FuelType_ As String, _
                            ByVal RowDesc_ As String, _
                            ByVal UniqueIdentifierValue_ As String _
    ) As Boolean
        ' Stays False when any step below throws, because True is only assigned after
        ' ExecuteNonQuery returns.
        Insert_ = False
        Dim SqlCommand_Insert As SqlCommand = Nothing
        Try
            ' The sort key is derived from the code through the shared helper (with 10 passed to
            ' it), so RowCodeSort stays consistent with RowCode. Update_ recomputes it the same
            ' way.
            Dim RowCodeSort_ As String = ERP_Common.Common.Common.GetRowCodeSort(RowCode_, 10)
            ' Company and user come from global session state rather than parameters, so a row is
            ' always stamped with the current company and user.
            Dim GN_Company_ID_ As Int32 = CInt(CurrentCompanyInfo_.RowID)
            Dim InsertedBy_ As Integer = CInt(CurrentUserInfo_.RowID)
            Dim FDateInsert_ As String = FarsiDate.strFarsiDate
            Dim FTimeInsert_ As String = MyFormatTime()
            ' ArrFields and ArrValues are paired by position. Adding, removing or reordering an
            ' entry in one array without the other puts values into the wrong columns.
            Dim ArrFields() As Object = { _
                                        RowCode, _
                                        RowCodeSort, _
                                        ProductionYear, _
                                        ChassisNo, _
                                        EngineNo, _
                                        VinNo, _
                                        StripColor, _
                                        CarColor, _
                                        SystemAndType, _
                                        FuelType, _
                                        RowDesc, _
                                        GN_Company_ID, _
                                        InsertedBy, _
                                        FDateInsert, _
                                        FTimeInsert, _
                                        UniqueIdentifierValue _
                                        }
            Dim ArrValues() As Object = { _
                                        RowCode_, _
                                        RowCodeSort_, _
                                        ProductionYear_, _
                                        ChassisNo_, _
                                        EngineNo_, _
                                        VinNo_, _
                                        StripColor_, _
                                        CarColor_, _
                                        SystemAndType_, _
                                        FuelType_, _
                                        RowDesc_, _
                                        GN_Company_ID_, _
                                        InsertedBy_, _
                                        FDateInsert_, _
                                        FTimeInsert_, _
                                        UniqueIdentifierValue_ _
                                        }
            SqlCommand_Insert = SQL_Builder.Build_Insert_Command(TableName_, ArrFields, ArrValues)
            SqlCommand_Insert.Connection = Connection_
            SqlCommand_Insert.Transaction = Transaction_
            ' No row-count check is made here. An insert that executes without an exception counts
            ' as success.
            SqlCommand_Insert.ExecuteNonQuery()
            Insert_ = True
        Catch SqlException_ As SqlException
            With Err_
                .ErrDesc = SqlException_.Message
                .ErrNumber = Err.Number & " / " & SqlException_.ErrorCode
                .ErrRutine = ClassFullName_ & "Insert_"
            End With
        Catch Exception_ As Exception
            With Err_
                .ErrDesc = Exception_.Message
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_ & "Insert_"
            End With
        Finally
            If SqlCommand_Insert IsNot Nothing Then SqlCommand_Insert.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns True only when at least one row with RowID_ was changed. An id that matches nothing
    ''' returns False and leaves Err_ untouched.
    ''' </summary>
    Public Function Update_(ByVal RowID_ As Int64, _
                            ByVal RowCode_ As String, _
                            ByVal ProductionYear_ As String, _
                            ByVal ChassisNo_ As String, _
                            ByVal EngineNo_ As String, _
                            ByVal VinNo_ As String, _
                            ByVal StripColor_ As String, _
                            ByVal CarColor_ As String, _
                            ByVal SystemAndType_ As String, _
                            ByVal FuelType_ As String, _
                            ByVal IsActive_ As Boolean, _
                            ByVal RowDesc_ As String _
                            ) As Boolean
        Update_ = False
        Dim SqlCommand_Update As SqlCommand = Nothing
        Try
            ' RowCodeSort is rewritten on every update, so a changed RowCode_ also changes its
            ' sort key.
            Dim RowCodeSort_ As String = ERP_Common.Common.Common.GetRowCodeSort(RowCode_, 10)
            Dim UpdatedBy_ As Integer = CInt(CurrentUserInfo_.RowID)
            Dim FDateUpdate_ As String = FarsiDate.strFarsiDate
            Dim FTimeUpdate_ As String = MyFormatTime()
            ' These two values are not data. They carry a marker prefix followed by SQL text,
            ' GETDATE() and RowUpdateVersion + 1, which are handed to SQL_Builder in place of
            ' plain values. RowUpdateVersion therefore rises by one on each successful update, for
            ' example from 4 to 5.
            Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> " & "GETDATE()" & " "
            Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> " & "(" & RowUpdateVersion & " + 1) "
            ' Must stay aligned entry for entry with ArrValues below, as in Insert_.
            Dim ArrFields() As Object = { _
                                        RowCode, _
                                        RowCodeSort, _
                                        ProductionYear, _
                                        ChassisNo, _
                                        EngineNo, _
                                        VinNo, _
                                        StripColor, _
                                        CarColor, _
                                        SystemAndType, _
                                        FuelType, _
                                        IsActive, _
                                        RowDesc, _
                                        UpdatedBy, _
                                        FDateUpdate, _
                                        FTimeUpdate, _
                                        UpdateServerDateTime, _
                                        RowUpdateVersion _
                                        }
            Dim ArrValues() As Object = { _
                                        RowCode_, _
                                        RowCodeSort_, _
                                        ProductionYear_, _
                                        ChassisNo_, _
                                        EngineNo_, _
                                        VinNo_, _
                                        StripColor_, _
                                        CarColor_, _
                                        SystemAndType_, _
                                        FuelType_, _
                                        IsActive_, _
                                        RowDesc_, _
                                        UpdatedBy_, _
                                        FDateUpdate_, _
                                        FTimeUpdate_, _
                                        UpdateServerDateTime_, _
                                        RowUpdateVersion_ _
                                        }
            ' The WHERE clause names @RowID, and the parameter itself is added afterwards. The
            ' builder only produces the text and its own parameters, so this addition must happen
            ' before execution.
            SqlCommand_Update = SQL_Builder.Build_Update_Command(TableName_, ArrFields, ArrValues, "(" & RowID & " = @" & RowID & ")")
            SqlCommand_Update.Connection = Connection_
            SqlCommand_Update.Transaction = Transaction_
            SqlCommand_Update.Parameters.AddWithValue("@" & RowID, RowID_)

            ' ExecuteNonQuery gives the number of affected rows, so 0 means no car with that
            ' RowID_ existed in the table.
            If SqlCommand_Update.ExecuteNonQuery() > 0 Then
                Update_ = True
            End If
        Catch SqlException_ As SqlException
            With Err_
                .ErrDesc = SqlException_.Message
                .ErrNumber = Err.Number & " / " & SqlException_.ErrorCode
                .ErrRutine = ClassFullName_ & "Update_"
            End With
        Catch Exception_ As Exception
            With Err_
                .ErrDesc = Exception_.Message
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_ & "Update_"
            End With
        Finally
            If SqlCommand_Update IsNot Nothing Then SqlCommand_Update.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' The row is matched on RowID alone, through SQL_Builder. True means at least one row was
    ''' removed, and False covers both "no such row" and an exception.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Int64) As Boolean
        Delete_ = False
        ' The command created here is replaced by the builder's result on success. Whichever
        ' object the variable holds at the end is disposed in Finally.
        Dim SqlCommand_Delete As New SqlCommand()
        Try
            Dim ArrFields() As Object = {RowID}
            Dim ArrValues() As Object = {RowID_}
            SqlCommand_Delete = SQL_Builder.Build_Delete_Command(TableName_, ArrFields, ArrValues)
            SqlCommand_Delete.Connection = Connection_
            SqlCommand_Delete.Transaction = Transaction_
            If SqlCommand_Delete.ExecuteNonQuery() > 0 Then
                Delete_ = True
            End If
        Catch SqlException_ As SqlException
            With Err_
                .ErrDesc = SqlException_.Message
                .ErrNumber = Err.Number & "/" & SqlException_.ErrorCode
                .ErrRutine = ClassFullName_ & "Delete_"
            End With
        Catch Exception_ As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_ & "Delete_"
            End With
        Finally
            SqlCommand_Delete.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Opens a short-lived connection of its own and returns the first table filled. That table has
    ''' zero rows when RowID_ is unknown. Exceptions are logged to Err_ and then rethrown, so
    ''' callers such as CanEdit see them.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Int64) As DataTable
        Dim DataSet_ As New DataSet()
        Dim SqlDataAdapter_ As New SqlDataAdapter()
        Dim SqlConnection_ As New SqlConnection(CnString)
        Dim SqlCommand_ As New SqlCommand()
        Try
            SqlConnection_.Open()
            ' Builds a SELECT over all columns with a parameterised RowID condition. Unlike
            ' Select_All, this query is not filtered by company and sets no isolation level.
            SqlCommand_ = SQL_Builder.Build_SelectAll_Command(TableName_, "(" & RowID & " = @" & RowID & ")")
            SqlCommand_.Connection = SqlConnection_
            SqlCommand_.Parameters.AddWithValue("@" & RowID, RowID_)
            SqlDataAdapter_.SelectCommand = SqlCommand_
            SqlDataAdapter_.Fill(DataSet_)
        Catch SqlException_ As SqlException
            With Err_
                .ErrDesc = SqlException_.Message
                .ErrNumber = CStr(Err.Number) & "/" & CStr(SqlException_.ErrorCode)
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
            ' Rethrown after logging. Without it, Tables(0) below would be read from an empty
            ' DataSet.
            Throw
        Catch Exception_ As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
            Throw
        Finally
            SqlCommand_.Dispose()
            SqlDataAdapter_.Dispose()
            If SqlConnection_.State = ConnectionState.Open Then
                SqlConnection_.Close()
            End If
        End Try
        ' Runs only when Fill succeeded, so the DataSet holds at least one table here.
        Return DataSet_.Tables(0)
    End Function
    Public Function Select_All(ByVal IsActive_ As ERP_Common.Enums.IsActive, _
                        ByVal ProductionYear_ As String, _
                        ByVal StripColor_ As String, _
                        ByVal CarColor_ As String, _
                        ByVal SystemAndType_ As String, _
                        ByVal FuelType_ As String, _
                        ByVal Where_ As String) As DataTable
        Dim DataSet_ As New DataSet()
        Dim SqlDataAdapter_ As New SqlDataAdapter()
        Dim SqlConnection_ As New SqlConnection(CnString)
        Dim SqlCommand_ As New SqlCommand()
        Try
            Dim WhereIsActive_ As String = ""
            ' All adds no condition, and Active or DeActive compare IsActive with 1 or 0. Any
            ' other enum value leaves the string empty, which behaves like All.
            Select Case IsActive_
                Case ERP_Common.Enums.IsActive.All : WhereIsActive_ = ""
                Case ERP_Common.Enums.IsActive.Active : WhereIsActive_ = "and (A." & IsActive & "=1)"
                Case ERP_Common.Enums.IsActive.DeActive : WhereIsActive_ = "and (A." & IsActive & "=0)"
            End Select
            Dim SqlStr As String = ""
            SqlStr &= "SELECT A.*" & vbCrLf
            ' The three extra columns come from LEFT JOINs, so a car with no matching driver or
            ' user still appears, with Nothing in those columns.
            SqlStr &= ",CDP_P." & PN.RowName & " AS " & TX_CarDriverPrimary_N & vbCrLf
            SqlStr &= ",U1." & SC_UserInfo.RowName & " AS " & InsertedBy_N & vbCrLf
            SqlStr &= ",U2." & SC_UserInfo.RowName & " AS " & UpdatedBy_N & vbCrLf
            SqlStr &= "FROM " & TX_Car.TableName_ & " A " & vbCrLf
            ' Only assignment rows whose IsCurrent is 'True' join. A car with more than one such
            ' row appears once for each of them.
            SqlStr &= "LEFT JOIN " & TX_CarDriverPrimary.TableName_ & " CDP ON A." & TX_Car.RowID & " = CDP." & TX_CarDriverPrimary.TX_Car_ID & " AND CDP." & TX_CarDriverPrimary.IsCurrent & " = 'True'" & vbCrLf
            SqlStr &= "LEFT JOIN " & TX_Driver.TableName_ & " CDP_D ON CDP." & TX_CarDriverPrimary.TX_Driver_ID & " = CDP_D." & TX_Driver.RowID & vbCrLf
            ' Reaches PN through the driver's GN_Person_ID and exposes PN.RowName as
            ' TX_CarDriverPrimary_N.
            SqlStr &= "LEFT JOIN " & PN.TableName_ & " CDP_P ON CDP_D." & TX_Driver.GN_Person_ID & " = CDP_P." & PN.RowID & vbCrLf
            SqlStr &= "LEFT JOIN " & SC_UserInfo.TableName_ & " U1 ON A." & InsertedBy & " = U1." & SC_UserInfo.RowID & vbCrLf
            SqlStr &= "LEFT JOIN " & SC_UserInfo.TableName_ & " U2 ON A." & UpdatedBy & " = U2." & SC_UserInfo.RowID & vbCrLf
            SqlStr &= "WHERE (1=1)" & vbCrLf
            ' The company condition is always present, so rows of other companies are never
            ' returned, whatever Where_ holds.
            SqlStr &= "AND (A." & GN_Company_ID & " = @" & GN_Company_ID & ")" & vbCrLf
            ' Whitespace-only input counts as "no filter". For example, CarColor_ = "White" adds
            ' "AND (A.CarColor = @CarColor)", while "  " adds nothing.
            If ProductionYear_.Trim.Length > 0 Then
                SqlStr &= "AND (A." & TX_Car.ProductionYear & " = @" & TX_Car.ProductionYear & ")" & vbCrLf
            End If
            If StripColor_.Trim.Length > 0 Then
                SqlStr &= "AND (A." & TX_Car.StripColor & " = @" & TX_Car.StripColor & ")" & vbCrLf
            End If
            If CarColor_.Trim.Length > 0 Then
                SqlStr &= "AND (A." & TX_Car.CarColor & " = @" & TX_Car.CarColor & ")" & vbCrLf
            End If
            If SystemAndType_.Trim.Length > 0 Then
                SqlStr &= "AND (A." & TX_Car.SystemAndType & " = @" & TX_Car.SystemAndType & ")" & vbCrLf
            End If
            If FuelType_.Trim.Length > 0 Then
                SqlStr &= "AND (A." & TX_Car.FuelType & " = @" & TX_Car.FuelType & ")" & vbCrLf
            End If
            ' Appended last, after the optional filters. This works because the string starts with
            ' "and" and the WHERE clause always starts with (1=1).
            SqlStr &= WhereIsActive_ & vbCrLf

            Dim Str_Where As String = ""
            ' The inner query is wrapped as derived table Q so that Where_ can refer to the
            ' aliases TX_CarDriverPrimary_N, InsertedBy_N and UpdatedBy_N. A WHERE at the same
            ' level as the SELECT that defines those aliases cannot reference them. Dirty reads
            ' are allowed for the whole batch.
            Str_Where &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Str_Where &= "SELECT * FROM " & vbCrLf
            Str_Where &= "(" & SqlStr & ")Q" & vbCrLf
            Str_Where &= "WHERE (1=1) " & vbCrLf
            Str_Where &= Where_ & vbCrLf
            Str_Where &= vbCrLf
            SqlConnection_.Open()
            With SqlCommand_
                .Connection = SqlConnection_
                .CommandType = CommandType.Text
                .CommandText = Str_Where
                With .Parameters
                    ' Every filter parameter is added whether or not its condition was appended,
                    ' so the parameter list does not depend on which filters are set. Parameters
                    ' the text does not name are simply unused.
                    .AddWithValue("@" & GN_Company_ID, CurrentCompanyInfo_.RowID)
                    .AddWithValue("@" & TX_Car.ProductionYear, ProductionYear_)
                    .AddWithValue("@" & TX_Car.StripColor, StripColor_)
                    .AddWithValue("@" & TX_Car.CarColor, CarColor_)
                    .AddWithValue("@" & TX_Car.SystemAndType, SystemAndType_)
                    .AddWithValue("@" & TX_Car.FuelType, FuelType_)
                End With
            End With
            SqlDataAdapter_.SelectCommand = SqlCommand_
            SqlDataAdapter_.Fill(DataSet_)
        Catch SqlException_ As SqlException
            With Err_
                .ErrDesc = SqlException_.Message
                .ErrNumber = CStr(Err.Number) & "/" & CStr(SqlException_.ErrorCode)
                .ErrRutine = ClassFullName_ & "Select_All"
            End With
            Throw
        Catch Exception_ As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_ & "Select_All"
            End With
            Throw
        Finally
            SqlCommand_.Dispose()
            SqlDataAdapter_.Dispose()
            If SqlConnection_.State = ConnectionState.Open Then
                SqlConnection_.Close()
            End If
        End Try
        Return DataSet_.Tables(0)
    End Function

#Region "Is_Unique ..."
    ''' <summary>
    ''' True when no other row of the current company uses RowCode_ in its given form or in the
    ''' forms returned by GetFarsi and GetArabic. Pass the edited row's id as RowID_ so the row does
    ''' not collide with itself, or a value that matches no row for a new car. Any exception leaves
    ''' the result False, which reads as "not unique".
    ''' </summary>
    Public Function IsUnique_RowCode(ByVal RowCode_ As String, ByVal RowID_ As Int64) As Boolean
        IsUnique_RowCode = False
        Dim SqlConnection_ As New SqlConnection(CnString)
        Dim SqlCommand_ As New SqlCommand()
        Try

            Dim SqlStr As String = ""
            SqlStr &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SqlStr &= "SELECT COUNT(*) " & vbCrLf
            SqlStr &= "FROM " & TX_Car.TableName_ & " A" & vbCrLf
            SqlStr &= "WHERE (A." & GN_Company_ID & " = @" & GN_Company_ID & ")" & vbCrLf
            ' Three spellings are compared, so a code typed with one character set still clashes
            ' with the same code stored in another.
            SqlStr &= "AND ((A." & RowCode & " = @" & RowCode & ")" & vbCrLf
            SqlStr &= "OR (A." & RowCode & " = @" & RowCode & "_Farsi" & ")" & vbCrLf
            SqlStr &= "OR (A." & RowCode & " = @" & RowCode & "_Arabic" & "))" & vbCrLf
            ' Excludes the row being edited. For example, when editing row 7 with code A1, a count
            ' of 0 means only row 7 holds A1, and a count of 1 means another row does.
            SqlStr &= "AND (A." & TX_Car.RowID & " <> @" & TX_Car.RowID & ")" & vbCrLf
            SqlStr &= vbCrLf
            SqlConnection_.Open()
            With SqlCommand_
                .Connection = SqlConnection_
                .CommandType = CommandType.Text
                .CommandText = SqlStr
                With .Parameters
                    .AddWithValue("@" & GN_Company_ID, CurrentCompanyInfo_.RowID)
                    .AddWithValue("@" & TX_Car.RowCode, RowCode_)
                    .AddWithValue("@" & TX_Car.RowCode & "_Farsi", WelmeviaLibrary.WelmeviaValidation.Validating.GetFarsi(RowCode_))
                    .AddWithValue("@" & TX_Car.RowCode & "_Arabic", WelmeviaLibrary.WelmeviaValidation.Validating.GetArabic(RowCode_))
                    .AddWithValue("@" & TX_Car.RowID, RowID_)
                End With
            End With
            ' The scalar goes through GetNumericValue with 0 as the fallback before conversion to
            ' Int64. Any nonzero count makes the code non-unique.
            Dim Obj As Int64 = CLng(Validating.GetNumericValue(SqlCommand_.ExecuteScalar(), 0))
            If (Obj = 0) Then
                IsUnique_RowCode = True
            Else
                IsUnique_RowCode = False
            End If

        Catch SqlException_ As SqlException
            With Err_
                .ErrDesc = SqlException_.Message
                .ErrNumber = Err.Number & "/" & SqlException_.ErrorCode
                .ErrRutine = ClassFullName_ & "IsUnique_RowCode"
            End With
        Catch Exception_ As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_ & "IsUnique_RowCode"
            End With
        Finally
            ' The command is released by dropping the reference rather than by Dispose. The
            ' connection is closed only if it was opened.
            SqlCommand_ = Nothing
            If SqlConnection_.State = ConnectionState.Open Then
                SqlConnection_.Close()
            End If
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Only checks that the row still exists. Err_ is cleared first, so after a False it holds only
    ''' the not-found message. Because Select_By_RowID rethrows, a database error escapes from here
    ''' as an exception rather than as False.
    ''' </summary>
    Public Function CanEdit(ByVal RowID_ As Int64, ByVal IsShowErrMsg_ As Boolean) As Boolean
        CanEdit = False
        Err_.ClearErr()
        If (Select_By_RowID(RowID_).Rows.Count = 0) Then
            Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
        Else
            CanEdit = True
        End If
        ' The message box appears only when both conditions hold, so callers that do their own
        ' reporting pass False and read Err_.ErrDesc.
        If (CanEdit = False) And (IsShowErrMsg_) Then
            Err_.MsgErr()
        End If
    End Function
    ''' <summary>
    ''' Mirrors CanEdit with a delete-specific message. It checks existence only and does not look
    ''' for rows elsewhere that refer to this car.
    ''' </summary>
    Public Function CanDelete(ByVal RowID_ As Int64, ByVal IsShowErrMsg_ As Boolean) As Boolean
        CanDelete = False
        Err_.ClearErr()
        If (Select_By_RowID(RowID_).Rows.Count = 0) Then
            Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
        Else
            CanDelete = True
        End If
        ' As in CanEdit, Err_.MsgErr is called only for a refusal and only when asked.
        If (CanDelete = False) And (IsShowErrMsg_) Then
            Err_.MsgErr()
        End If
    End Function
End Class
End Namespace
