Option Strict On
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports ERP_Common
Imports ERP_Common.Common
Imports WelmeviaLibrary.WelmeviaSQL
Imports WelmeviaLibrary.FarsiDate
Imports WelmeviaLibrary.WelmeviaValidation
Imports WelmeviaLibrary

Namespace QuameFen
    Public Class SK_SaleBeforeInvoiceH

        ''' <summary>
        ''' Prefix joined with the method name and stored in Err_.ErrRutine whenever a method here
        ''' catches an error, so a recorded error names the class and method that raised it.
        ''' </summary>
        Private Const ClassFullName_ As String = "ERP_DatabaseLayer.QuameFen.SK_SaleBeforeInvoiceH."
        ''' <summary>
        ''' Passed to the SQL_Builder insert, update, delete and select-all helpers. The
        ''' hand-written queries further down spell the table name out in their own text, so
        ''' renaming the table means changing both places.
        ''' </summary>
        Public Const TableName_ As String = "SK_SaleBeforeInvoiceH"

        ''' <summary>
        ''' Column names of the table. Insert_, Update_ and Delete_ pass them to SQL_Builder as
        ''' field lists, so each string must match the real column name exactly.
        ''' </summary>
        Public Const RowID As String = "RowID"
        Public Const GN_Company_ID As String = "GN_Company_ID"
        Public Const GN_Person_GN_Fix_PersonType_ID As String = "GN_Person_GN_Fix_PersonType_ID"
        Public Const DocNo As String = "DocNo"
        Public Const InvoiceFDate As String = "InvoiceFDate"
        Public Const InvoiceDate As String = "InvoiceDate"
        Public Const IsCash As String = "IsCash"
        Public Const IsNonCash As String = "IsNonCash"
        Public Const CountDetail As String = "CountDetail"
        Public Const SumTotal As String = "SumTotal"
        Public Const SumDiscount As String = "SumDiscount"
        Public Const SumTotalMinusSumDiscount As String = "SumTotalMinusSumDiscount"
        Public Const SumTax As String = "SumTax"
        Public Const SumTotalMinusSumDiscountPlusSumTax As String = "SumTotalMinusSumDiscountPlusSumTax"
        Public Const ExpirationFDate As String = "ExpirationFDate"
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
        ''' Caller-supplied transaction. Only Insert_, Update_ and Delete_ attach it to their
        ''' commands, so several writes can commit or roll back together.
        ''' </summary>
        Private Transaction_ As SqlClient.SqlTransaction
        ''' <summary>
        ''' Caller-supplied connection, used only by the three write methods. The select and lookup
        ''' methods each open their own connection from CnString and never use this one.
        ''' </summary>
        Private Connection_ As SqlClient.SqlConnection
        Property Transaction() As SqlClient.SqlTransaction
            Get
                Return Transaction_
            End Get
            Set(ByVal Value As SqlClient.SqlTransaction)
                Transaction_ = Value
            End Set
        End Property
        Property Connection() As SqlClient.SqlConnection
            Get
                Return Connection_
            End Get
            Set(ByVal Value As SqlClient.SqlConnection)
                Connection_ = Value
            End Set
        End Property

#Region "Constructors"
        ''' <summary>
        ''' Use this constructor before calling any write method. The connection is expected to be
        ''' open, and the transaction, if given, must belong to that connection.
        ''' </summary>
        Public Sub New(ByVal _Transaction As SqlClient.SqlTransaction, ByVal _Connection As SqlClient.SqlConnection)
            Transaction_ = _Transaction
            Connection_ = _Connection
        End Sub
        ''' <summary>
        ''' Leaves the transaction and connection unset. That is enough for the select, lookup and
        ''' CanEdit/CanDelete methods, which build their own connections, but not for the writes.
        ''' </summary>
        Public Sub New()
        End Sub
#End Region

#Region " CRUID "

        ''' <summary>
        ''' Inserts one header row and returns True only when the server reports at least one
        ''' affected row. On any exception it returns False, leaves the details in Err_ and does not
        ''' rethrow, so callers must check the result.
        ''' </summary>
        Public Function Insert_(ByVal GN_Person_GN_Fix_PersonType_ID_ As Long, _
                                ByVal DocNo_ As Double, _
                                ByVal InvoiceFDate_ As String, _
                                ByVal IsCash_ As Boolean, _
                                ByVal IsNonCash_ As Boolean, _
                                ByVal ExpirationFDate_ As String, _
                                ByVal RowDesc_ As String, _
                                ByVal UniqueIdentifierValue_ As String) As Boolean

            ' Created here so the Finally block always has a command to dispose, even if building
            ' the real command fails.
            Dim objComm As New SqlClient.SqlCommand
            Try

                ' ========================================================================================
                Dim InvoiceDate_ = ERP_Common.Common.Common.MiladiDate_YYYY_MM_DD(InvoiceFDate_)
                ' ========================================================================================
                Dim SumTotal_ As Decimal = 0
                ' The totals and the detail count always start at zero on insert. Nothing else in
                ' this class changes them afterwards: Update_ leaves these columns out.
                Dim SumDiscount_ As Decimal = 0
                Dim SumTotalMinusSumDiscount_ As Decimal = 0
                Dim SumTax_ As Decimal = 0
                Dim SumTotalMinusSumDiscountPlusSumTax_ As Decimal = 0
                ' ========================================================================================
                Dim CountDetail_ As Integer = 0

                ' The company and the inserting user come from the shared current-session objects,
                ' not from parameters. A row is therefore always stamped with whoever is logged
                ' in.
                Dim CurrentCompanyInfo_RowID_ As Integer = CInt(CurrentCompanyInfo_.RowID)
                Dim CurrentUserInfo_RowID_ As Integer = CInt(CurrentUserInfo_.RowID)
                ' The insert date and time are taken from the client's clock, in the program's own
                ' date and time formats. The server's clock is not used.
                Dim fDateInsert_ As String = strFarsiDate
                Dim fTimeInsert_ As String = WelmeviaLibrary.Common.Common.MyFormatTime

                ' ObjectField and ObjectValue are paired by position, 19 entries each. Adding,
                ' removing or reordering a column must be done at the same index in both arrays,
                ' or values land in the wrong columns.
                Dim ObjectField() As Object = { _
                                              GN_Company_ID, _
                                              GN_Person_GN_Fix_PersonType_ID, _
                                              DocNo, _
                                              InvoiceFDate, _
                                              InvoiceDate, _
                                              IsCash, _
                                              IsNonCash, _
                                              CountDetail, _
                                              SumTotal, _
                                              SumDiscount, _
                                              SumTotalMinusSumDiscount, _
                                              SumTax, _
                                              SumTotalMinusSumDiscountPlusSumTax, _
                                              ExpirationFDate, _
                                              RowDesc, _
                                              InsertedBy, _
                                              FDateInsert, _
                                              FTimeInsert, _
                                              UniqueIdentifierValue}

                Dim ObjectValue() As Object = { _
                                              CurrentCompanyInfo_RowID_, _
                                              GN_Person_GN_Fix_PersonType_ID_, _
                                              DocNo_, _
                                              InvoiceFDate_, _
                                              InvoiceDate_, _
                                              IsCash_, _
                                              IsNonCash_, _
                                              CountDetail_, _
                                              SumTotal_, _
                                              SumDiscount_, _
                                              SumTotalMinusSumDiscount_, _
                                              SumTax_, _
                                              SumTotalMinusSumDiscountPlusSumTax_, _
                                              ExpirationFDate_, _
                                              RowDesc_, _
                                              CurrentUserInfo_RowID_, _
                                              fDateInsert_, _
                                              fTimeInsert_, _
                                              UniqueIdentifierValue_}

                ' The builder returns a new command for the table, field list and value list. The
                ' connection and transaction must be attached afterwards, as the next two lines
                ' do.
                objComm = SQL_Builder.Build_Insert_Command(TableName_, ObjectField, ObjectValue)

                objComm.Connection = Connection_
                objComm.Transaction = Transaction_

                ' ExecuteNonQuery returns the affected row count. Zero leaves the function at its
                ' default of False.
                If objComm.ExecuteNonQuery() > 0 Then
                    Insert_ = True
                End If

            Catch ex As SqlException
                ' Err.Number reads the Visual Basic error object, which is filled from the caught
                ' exception. The SqlException's ErrorCode is appended after a slash to keep both
                ' values.
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                Err_.ErrRutine = ClassFullName_ & "Insert_"
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = CStr(Err.Number)
                Err_.ErrRutine = ClassFullName_ & "Insert_"
            Finally
                ' Disposes whichever command objComm refers to at this point: the one returned by
                ' the builder, or the initial empty one if building failed.
                objComm.Dispose()
            End Try

        End Function
        ''' <summary>
        ''' Rewrites the editable columns of one row chosen by RowID. The company, totals, detail
        ''' count, UniqueIdentifierValue and insert audit columns are left untouched. It returns
        ''' True only when a row was affected, and records errors in Err_ without rethrowing.
        ''' </summary>
        Public Function Update_(ByVal RowID_ As Long, _
                                ByVal GN_Person_GN_Fix_PersonType_ID_ As Long, _
                                ByVal DocNo_ As Double, _
                                ByVal InvoiceFDate_ As String, _
                                ByVal IsCash_ As Boolean, _
                                ByVal IsNonCash_ As Boolean, _
                                ByVal ExpirationFDate_ As String, _
                                ByVal RowDesc_ As String) As Boolean

            Dim objComm As New SqlClient.SqlCommand
            Try

                ' ========================================================================================
                Dim InvoiceDate_ = ERP_Common.Common.Common.MiladiDate_YYYY_MM_DD(InvoiceFDate_)
                ' ========================================================================================
                Dim UpdatedBy_ As Integer = CInt(CurrentUserInfo_.RowID)
                Dim FDateUpdate_ As String = strFarsiDate
                Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime
                ' These two values are not data. After the "<<Sql_Keyword>>" prefix they hold SQL
                ' text: the server clock and the row's current version plus one. For example, a
                ' row at version 3 moves to 4 on a successful update.
                Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
                Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

                ' Paired by position with ObjectValue below, 13 entries each. Both arrays must be
                ' kept in the same order.
                Dim ObjectField() As Object = { _
                                                GN_Person_GN_Fix_PersonType_ID, _
                                                DocNo, _
                                                InvoiceFDate, _
                                                InvoiceDate, _
                                                IsCash, _
                                                IsNonCash, _
                                                ExpirationFDate, _
                                                RowDesc, _
                                                UpdatedBy, _
                                                FDateUpdate, _
                                                FTimeUpdate, _
                                                UpdateServerDateTime, _
                                                RowUpdateVersion}

                Dim ObjectValue() As Object = { _
                                                GN_Person_GN_Fix_PersonType_ID_, _
                                                DocNo_, _
                                                InvoiceFDate_, _
                                                InvoiceDate_, _
                                                IsCash_, _
                                                IsNonCash_, _
                                                ExpirationFDate_, _
                                                RowDesc_, _
                                                UpdatedBy_, _
                                                FDateUpdate_, _
                                                FTimeUpdate_, _
                                                UpdateServerDateTime_, _
                                                RowUpdateVersion_}

                ' The WHERE text refers to @RowID. The builder does not receive RowID_ itself,
                ' which is why the parameter is added by hand after the command is built.
                objComm = SQL_Builder.Build_Update_Command(TableName_, ObjectField, ObjectValue, "(RowID = @RowID)")

                objComm.Connection = Connection_
                objComm.Transaction = Transaction_

                ' Added after the builder runs because the builder only knows the field and value
                ' arrays. Without this parameter the command fails when executed.
                objComm.Parameters.AddWithValue("@RowID", RowID_)

                If objComm.ExecuteNonQuery() > 0 Then
                    Update_ = True
                End If

            Catch ex As SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                Err_.ErrRutine = ClassFullName_ & "Update_"
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = CStr(Err.Number)
                Err_.ErrRutine = ClassFullName_ & "Update_"
            Finally
                objComm.Dispose()
            End Try

        End Function
        ''' <summary>
        ''' Deletes a row by RowID alone, with no company condition. It returns True when a row was
        ''' removed and False when none matched or an error was recorded.
        ''' </summary>
        Public Function Delete_(ByVal RowID_ As Long) As Boolean

            Dim objComm As New SqlClient.SqlCommand
            Try

                ' One field and one value: the builder turns these into the delete condition on
                ' RowID.
                Dim ObjectField() As Object = {RowID}
                Dim ObjectValue() As Object = {RowID_}

                objComm = SQL_Builder.Build_Delete_Command(TableName_, ObjectField, ObjectValue)

                objComm.Connection = Connection_
                objComm.Transaction = Transaction_

                If objComm.ExecuteNonQuery() > 0 Then
                    Delete_ = True
                End If

            Catch ex As SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                Err_.ErrRutine = ClassFullName_ & "Delete_"
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = CStr(Err.Number)
                Err_.ErrRutine = ClassFullName_ & "Delete_"
            Finally
                objComm.Dispose()
            End Try

        End Function
        ''' <summary>
        ''' Reads one row by RowID, with no company filter. It returns a table with zero or one row.
        ''' Unlike the write methods, it rethrows errors after recording them in Err_, so callers
        ''' see exceptions.
        ''' </summary>
        Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable


            Dim objDS As New DataSet
            Dim objDA As New SqlClient.SqlDataAdapter
            ' A private connection opened from CnString. The read does not take part in the
            ' caller's Transaction_.
            Dim Connection As New SqlClient.SqlConnection(CnString)
            Dim objComm As New SqlClient.SqlCommand
            Try

                Connection.Open()

                ' The builder produces a select of every column with the given condition. The
                ' parameter below supplies the @RowID value.
                objComm = SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
                objComm.Connection = Connection
                objComm.Parameters.AddWithValue("@RowID", RowID_)

                objDA.SelectCommand = objComm

                objDA.Fill(objDS)

            Catch ex As SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
                ' Rethrown after recording, so the Return below is never reached with an unfilled
                ' DataSet.
                Throw
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = CStr(Err.Number)
                Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
                Throw
            Finally
                objComm.Dispose()
                objDA.Dispose()

                ' Closes only the local connection. Transaction_ and Connection_ are not affected.
                If Connection.State = ConnectionState.Open Then Connection.Close()
            End Try

            ' The adapter's first result table. It is empty, not Nothing, when no row has this
            ' RowID.
            Return objDS.Tables(0)
        End Function
        ''' <summary>
        ''' Lists headers of the current company with the person code and name and the inserting and
        ''' updating user names. It builds an inner query from the filters, then wraps it so the
        ''' caller's extra condition can refer to the joined alias columns.
        ''' </summary>
        Public Function Select_All(ByVal IsActive_ As Enums.IsActive, _
                                   ByVal IsFilterTop100_ As Boolean, _
                                   ByVal GN_Person_GN_Fix_PersonType_ID_ As Long, _
                                   ByVal FDate_1_ As String, _
                                   ByVal FDate_2_ As String, _
                                   ByVal DocNo_1_ As Long, _
                                   ByVal DocNo_2_ As Long, _
                                   ByVal SearchDocs_ As Enums.SearchDocs, _
                                   ByVal Where_ As String) As DataTable

            Dim objDS As New DataSet
            Dim objDA As New SqlClient.SqlDataAdapter
            Dim Connection As New SqlClient.SqlConnection(CnString)
            Dim objComm As New SqlClient.SqlCommand
            Try

                ' ----------------------------------------------------------------------------
                Dim SqlStr_IsActive As String = ""
                ' Maps the enum to an extra condition on the inner query. All adds nothing, so
                ' active and inactive rows are both returned.
                Select Case IsActive_
                    Case Enums.IsActive.All
                        SqlStr_IsActive = ""
                    Case Enums.IsActive.OnlyActives
                        SqlStr_IsActive = "and (A.IsActive=1)"
                    Case Enums.IsActive.OnlyNonActives
                        SqlStr_IsActive = "and (A.IsActive=0)"
                End Select
                ' ----------------------------------------------------------------------------
                Dim SqlStr_1 As String = ""
                SqlStr_1 &= "SELECT " & vbNewLine
                ' With TOP(100), the ORDER BY RowID DESC added further down makes the inner query
                ' keep the 100 highest RowIDs.
                If IsFilterTop100_ = True Then
                    SqlStr_1 &= "TOP(100)" & vbNewLine
                End If
                SqlStr_1 &= " A.*" & vbNewLine
                ' LEFT JOINs keep headers whose person or user link has no match. The _C and _N
                ' alias columns are then Nothing for those rows.
                SqlStr_1 &= ",PFPT.RowCode AS GN_Person_GN_Fix_PersonType_ID_C" & vbNewLine
                SqlStr_1 &= ",P.RowName AS GN_Person_GN_Fix_PersonType_ID_N" & vbNewLine
                SqlStr_1 &= ",U1.RowName AS InsertedBy_N" & vbNewLine
                SqlStr_1 &= ",U2.RowName AS UpdatedBy_N" & vbNewLine
                SqlStr_1 &= "FROM SK_SaleBeforeInvoiceH A " & vbNewLine
                SqlStr_1 &= "LEFT JOIN GN_Person_GN_Fix_PersonType PFPT ON A.GN_Person_GN_Fix_PersonType_ID = PFPT.RowID" & vbNewLine
                SqlStr_1 &= "LEFT JOIN GN_Person P ON PFPT.GN_Person_ID = P.RowID" & vbNewLine
                SqlStr_1 &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbNewLine
                SqlStr_1 &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbNewLine
                SqlStr_1 &= "WHERE (1=1)" & vbNewLine
                ' The company filter always applies, using the session company. A caller cannot
                ' list another company's rows through this method.
                SqlStr_1 &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
                SqlStr_1 &= SqlStr_IsActive & vbNewLine

                ' -1 means any person. Any other value restricts the list to that person link.
                If GN_Person_GN_Fix_PersonType_ID_ <> -1 Then
                    SqlStr_1 &= "AND (A.GN_Person_GN_Fix_PersonType_ID = @GN_Person_GN_Fix_PersonType_ID)" & vbNewLine
                End If

                ' Only one kind of range applies per call. Both bounds are inclusive, and the date
                ' range compares the stored Persian date text as strings, so it works only when
                ' bounds and stored values share one fixed-width layout. AllDocs ignores both
                ' ranges.
                Select Case SearchDocs_
                    Case Enums.SearchDocs.FDate
                        SqlStr_1 &= "AND (A.InvoiceFDate BETWEEN @FDate_1 AND @FDate_2 )" & vbNewLine
                    Case Enums.SearchDocs.DocNo
                        SqlStr_1 &= "AND (A.DocNo BETWEEN @DocNo_1 AND @DocNo_2 )" & vbNewLine
                    Case Enums.SearchDocs.AllDocs
                        ' Add nothing!
                End Select

                ' ORDER BY is emitted only together with TOP because SQL Server rejects ORDER BY
                ' in a derived table that has no TOP. Adding it without TOP breaks the wrapped
                ' query below.
                If IsFilterTop100_ = True Then
                    SqlStr_1 &= "ORDER BY A.RowID DESC" & vbNewLine
                End If

                SqlStr_1 &= "" & vbNewLine
                ' ----------------------------------------------------------------------------
                Dim SqlStr_2 As String = ""
                ' READ UNCOMMITTED lets the read proceed without waiting on other transactions'
                ' locks. It may also return rows that are later rolled back.
                SqlStr_2 &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
                SqlStr_2 &= "SELECT * FROM " & vbNewLine
                ' The inner query becomes the derived table Q. The caller's extra condition can
                ' then use the alias columns such as GN_Person_GN_Fix_PersonType_ID_N, which the
                ' inner WHERE cannot see.
                SqlStr_2 &= "(" & SqlStr_1 & ")Q" & vbNewLine
                SqlStr_2 &= "WHERE (1=1) " & vbNewLine
                ' Where_ is appended verbatim after WHERE (1=1). It must begin with AND (or be
                ' empty) and must refer to columns of Q.
                SqlStr_2 &= "" & Where_ & vbNewLine
                SqlStr_2 &= "" & vbNewLine
                SqlStr_2 &= "" & vbNewLine
                ' ----------------------------------------------------------------------------
                ' ----------------------------------------------------------------------------
                Connection.Open()

                With objComm
                    .Connection = Connection
                    .CommandType = CommandType.Text
                    .CommandText = SqlStr_2
                    With .Parameters
                        ' All six parameters are always added, even when the text uses none of the
                        ' range parameters. SQL Server accepts parameters that the query does not
                        ' reference.
                        .AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                        .AddWithValue("@GN_Person_GN_Fix_PersonType_ID", GN_Person_GN_Fix_PersonType_ID_)
                        .AddWithValue("@FDate_1", FDate_1_)
                        .AddWithValue("@FDate_2", FDate_2_)
                        .AddWithValue("@DocNo_1", DocNo_1_)
                        .AddWithValue("@DocNo_2", DocNo_2_)
                    End With
                End With

                ' ----------------------------------------------------------------------------
                objDA.SelectCommand = objComm

                ' Fill opens nothing new here because the connection is already open. The result
                ' is the first and only table.
                objDA.Fill(objDS)

            Catch ex As SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                Err_.ErrRutine = ClassFullName_ & "Select_All"
                Throw
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = CStr(Err.Number)
                Err_.ErrRutine = ClassFullName_ & "Select_All"
                Throw
            Finally
                objComm.Dispose()
                objDA.Dispose()

                If Connection.State = ConnectionState.Open Then Connection.Close()
            End Try

            Return objDS.Tables(0)
        End Function
#End Region

#Region "Other Functions"
        ''' <summary>
        ''' Returns True when no other row of the current company has this DocNo. RowID_ is excluded
        ''' so an edited row does not collide with itself. Example: if DocNo 12 exists only on row
        ''' 5, checking 12 with RowID 5 counts 0 and gives True, while checking 12 with RowID 7
        ''' counts 1 and gives False.
        ''' </summary>
        Public Function IsUnique_DocNo(ByVal DocNo_ As Double, ByVal RowID_ As Long) As Boolean

            Dim Connection As New SqlClient.SqlConnection(CnString)
            Dim objComm As New SqlClient.SqlCommand
            Try

                Dim SqlStr As String = ""
                SqlStr &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
                SqlStr &= "SELECT COUNT(*) " & vbNewLine
                SqlStr &= "FROM SK_SaleBeforeInvoiceH A" & vbNewLine
                SqlStr &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
                SqlStr &= "AND (A.DocNo = @DocNo )" & vbNewLine
                SqlStr &= "AND (A.RowID <> @RowID)" & vbNewLine
                SqlStr &= "" & vbNewLine

                Connection.Open()

                With objComm
                    .Connection = Connection
                    ' CommandTimeout is in seconds, so the lookup may run for up to 2000 seconds
                    ' before timing out.
                    .CommandTimeout = 2000
                    .CommandType = CommandType.Text
                    .CommandText = SqlStr
                    With .Parameters
                        .AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                        .AddWithValue("@DocNo", DocNo_)
                        .AddWithValue("@RowID", RowID_)
                    End With
                End With

                ' COUNT(*) always returns one value. GetNumericValue turns it into a number, with
                ' 0 as the fallback. Any non-zero count means the number is taken.
                If CLng(Validating.GetNumericValue(objComm.ExecuteScalar, 0)) = 0 Then
                    IsUnique_DocNo = True
                Else
                    ' An error also ends with False, the Boolean default, with details in Err_.
                    ' Callers cannot tell "taken" from "failed" without checking Err_.
                    IsUnique_DocNo = False
                End If

            Catch ex As SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                Err_.ErrRutine = ClassFullName_ & "IsUnique_DocNo"
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = CStr(Err.Number)
                Err_.ErrRutine = ClassFullName_ & "IsUnique_DocNo"
            Finally
                objComm = Nothing
                If Connection.State = ConnectionState.Open Then Connection.Close()
            End Try

        End Function
        ''' <summary>
        ''' Reads the stored DocNo of one row by RowID, with no company filter. It returns -1 when
        ''' the lookup fails with an error, and passes -1 as the fallback when the scalar is not
        ''' numeric.
        ''' </summary>
        Public Function Get_DocNo(ByVal RowID_ As Long) As Double

            Get_DocNo = -1

            Dim Connection As New SqlClient.SqlConnection(CnString)
            Dim objComm As New SqlClient.SqlCommand
            Try

                Dim SqlStr As String = ""
                SqlStr &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
                SqlStr &= "SELECT A.DocNo " & vbNewLine
                SqlStr &= "FROM SK_SaleBeforeInvoiceH A" & vbNewLine
                SqlStr &= "WHERE (A.RowID = @RowID)" & vbNewLine
                SqlStr &= "" & vbNewLine

                Connection.Open()

                With objComm
                    .Connection = Connection
                    .CommandTimeout = 2000
                    .CommandType = CommandType.Text
                    .CommandText = SqlStr
                    With .Parameters
                        .AddWithValue("@RowID", RowID_)
                    End With
                End With

                ' ExecuteScalar gives Nothing when no row has this RowID, and the -1 fallback
                ' given to GetNumericValue covers that case.
                Get_DocNo = CDbl(Validating.GetNumericValue(objComm.ExecuteScalar, -1))


            Catch ex As SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                Err_.ErrRutine = ClassFullName_ & "Get_DocNo"
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = CStr(Err.Number)
                Err_.ErrRutine = ClassFullName_ & "Get_DocNo"
            Finally
                objComm = Nothing
                If Connection.State = ConnectionState.Open Then Connection.Close()
            End Try

        End Function
        ''' <summary>
        ''' Same pattern as Get_DocNo, for the person link column. The -1 preset stays in place if
        ''' an exception is recorded.
        ''' </summary>
        Public Function Get_GN_Person_GN_Fix_PersonType_ID(ByVal RowID_ As Long) As Long

            Get_GN_Person_GN_Fix_PersonType_ID = -1

            Dim Connection As New SqlClient.SqlConnection(CnString)
            Dim objComm As New SqlClient.SqlCommand
            Try

                Dim SqlStr As String = ""
                SqlStr &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
                SqlStr &= "SELECT A.GN_Person_GN_Fix_PersonType_ID " & vbNewLine
                SqlStr &= "FROM SK_SaleBeforeInvoiceH A" & vbNewLine
                SqlStr &= "WHERE (A.RowID = @RowID)" & vbNewLine
                SqlStr &= "" & vbNewLine

                Connection.Open()

                With objComm
                    .Connection = Connection
                    .CommandTimeout = 2000
                    .CommandType = CommandType.Text
                    .CommandText = SqlStr
                    With .Parameters
                        .AddWithValue("@RowID", RowID_)
                    End With
                End With

                Get_GN_Person_GN_Fix_PersonType_ID = CLng(Validating.GetNumericValue(objComm.ExecuteScalar, -1))

            Catch ex As SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                Err_.ErrRutine = ClassFullName_ & "Get_GN_Person_GN_Fix_PersonType_ID"
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = CStr(Err.Number)
                Err_.ErrRutine = ClassFullName_ & "Get_GN_Person_GN_Fix_PersonType_ID"
            Finally
                objComm = Nothing
                If Connection.State = ConnectionState.Open Then Connection.Close()
            End Try

        End Function
        ''' <summary>
        ''' Proposes the next document number for the current company: the highest existing DocNo
        ''' plus one. Example: with a maximum of 41 it returns 42, and with no rows for the company
        ''' ISNULL makes it 0 + 1 = 1.
        ''' </summary>
        Public Function Get_NEW_DocNo() As Long

            Get_NEW_DocNo = -1

            Dim Connection As New SqlClient.SqlConnection(CnString)
            Dim objComm As New SqlClient.SqlCommand
            Try

                Dim SqlStr As String = ""
                SqlStr &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
                ' The number is only read, not reserved. IsUnique_DocNo can check a chosen number
                ' against the rows already saved.
                SqlStr &= "SELECT ISNULL(MAX(A.DocNo),0) + 1 " & vbNewLine
                SqlStr &= "FROM SK_SaleBeforeInvoiceH A" & vbNewLine
                SqlStr &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
                SqlStr &= "" & vbNewLine

                Connection.Open()

                With objComm
                    .Connection = Connection
                    .CommandTimeout = 2000
                    .CommandType = CommandType.Text
                    .CommandText = SqlStr
                    With .Parameters
                        .AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                    End With
                End With

                ' CLng converts the result to a whole number even though DocNo is handled as
                ' Double elsewhere in this class.
                Get_NEW_DocNo = CLng(Validating.GetNumericValue(objComm.ExecuteScalar, -1))


            Catch ex As SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                Err_.ErrRutine = ClassFullName_ & "Get_NEW_DocNo"
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = CStr(Err.Number)
                Err_.ErrRutine = ClassFullName_ & "Get_NEW_DocNo"
            Finally
                objComm = Nothing
                If Connection.State = ConnectionState.Open Then Connection.Close()
            End Try

        End Function
        ''' <summary>
        ''' Allows editing only when the row still exists. The check goes through Select_By_RowID,
        ''' so a database error surfaces as an exception rather than a False result.
        ''' </summary>
        Public Function CanEdit(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
            CanEdit = False
            ' Clears Err_ first so an earlier message is not shown, or mistaken for this check's
            ' message.
            Err_.ClearErr()
            If Select_By_RowID(RowID_).Rows.Count = 0 Then
                Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
            Else
                CanEdit = True
            End If
            ' The stored message is shown only when editing is refused and the caller asked for
            ' it. Otherwise the message stays in Err_ for the caller.
            If CanEdit = False And IsShowErrMsg_ = True Then Err_.MsgErr()
        End Function
        ''' <summary>
        ''' Mirrors CanEdit with a delete-specific message. Existence is the only condition checked
        ''' before a delete.
        ''' </summary>
        Public Function CanDelete(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
            CanDelete = False
            Err_.ClearErr()
            If Select_By_RowID(RowID_).Rows.Count = 0 Then
                Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
            Else
                CanDelete = True
            End If
            ' When a row is found, nothing is shown and Err_ stays cleared.
            If CanDelete = False And IsShowErrMsg_ = True Then Err_.MsgErr()
        End Function
#End Region

    End Class
End Namespace
