Imports ERP_Common.PublicVariables
Imports WelmeviaLibrary
Imports WelmeviaLibrary.WelmeviaSQL
Imports WelmeviaLibrary.WelmeviaValidation

Namespace CommodityManagement
    ''' <summary>
    ''' Data access for the CM_GoodCodes table, which links a good to a code in a coding system.
    ''' Insert_, Update_ and Delete_ run on the Connection and Transaction the caller supplies, so
    ''' they take part in the caller's unit of work. Every select and check opens its own connection
    ''' from CnString and closes it before returning. No method rethrows: failures are recorded in
    ''' Err_, and the method returns False, an empty string or an empty DataTable.
    ''' </summary>
    Public Class CM_GoodCodes
        ' JUST USE THIS STRINGS
        Private Const ClassFullName_ As String = "ERP_DatabaseLayer.CommodityManagement.CM_GoodCodes."
#Region " Constants "
        ' Don't change this lines

        Public Const TableName_ As String = "CM_GoodCodes"

        ''' Name Of Database Table Columns 

        Public Const RowID As String = "RowID" ' Int64
        ''' <summary>
        ''' Insert_ fills this from CurrentCompanyInfo_.RowID and every read filters on it; callers
        ''' never pass it, and Update_ and Delete_ do not use it.
        ''' </summary>
        Public Const GN_Company_ID As String = "GN_Company_ID" ' Int32
        Public Const CM_Good_ID As String = "CM_Good_ID" ' Int64
        ''' <summary>
        ''' Together with CM_Good_ID this is the pair that Update_ and IsExist_ use to address one
        ''' code of a good.
        ''' </summary>
        Public Const CM_CodingSystems_ID As String = "CM_CodingSystems_ID" ' Int64
        Public Const Barcode As String = "Barcode" ' String

        Public Const RowDesc As String = "RowDesc" ' String
        ''' <summary>
        ''' Written only by Insert_; no method here updates or reads it back.
        ''' </summary>
        Public Const UniqueIdentifierValue As String = "UniqueIdentifierValue" ' String

#End Region

#Region " Constructor "
        ''' <summary>
        ''' Binds the write methods to the caller's connection and transaction. Both must stay
        ''' usable until the writes finish, because this class never opens, commits or closes them.
        ''' </summary>
        Public Sub New(ByVal _Transaction As SqlClient.SqlTransaction, ByVal _Connection As SqlClient.SqlConnection)
            Me.Transaction_ = _Transaction
            Me.Connection_ = _Connection
        End Sub

        ''' <summary>
        ''' Leaves Connection and Transaction as Nothing. Set them through the properties before
        ''' calling Insert_, Update_ or Delete_; otherwise ExecuteNonQuery throws, which is caught
        ''' and comes back as False. The read methods don't need them.
        ''' </summary>
        Public Sub New()
        End Sub

#End Region

#Region " Properties "
        ''' <summary>
        ''' Read only by the three write methods; the select methods run outside it on their own
        ''' connections.
        ''' </summary>
        Private Transaction_ As SqlClient.SqlTransaction
        Public Property Transaction() As SqlClient.SqlTransaction
            Get
                Return Transaction_
            End Get
            Set(ByVal Value As SqlClient.SqlTransaction)
                Transaction_ = Value
            End Set
        End Property
        Private Connection_ As SqlClient.SqlConnection
        Public Property Connection() As SqlClient.SqlConnection
            Get
                Return Connection_
            End Get
            Set(ByVal Value As SqlClient.SqlConnection)
                Connection_ = Value
            End Set
        End Property
#End Region

#Region " Insert "
        ''' <summary>
        ''' Adds one code row for a good. Returns True only when ExecuteNonQuery completes;
        ''' constraint violations or a missing connection come back as False, with details in Err_.
        ''' </summary>
        Public Function [Insert_](ByVal Barcode_ As String, _
                                        ByVal CM_Good_ID_ As Int64, _
                                        ByVal CM_CodingSystems_ID_ As Int64, _
                                        ByVal RowDesc_ As String, _
                                        ByVal UniqueIdentifierValue_ As String _
        ) As Boolean
            Dim Read_ As Boolean = False
            ' Created up front so the Finally block has a command to dispose, even when an
            ' exception occurs before the builder returns.
            Dim SQLC As New SQLClient.SqlCommand
            Try

                ' CInt throws OverflowException if the company RowID exceeds the Int32 range. The
                ' general catch turns that into a False return before any SQL runs.
                Dim GN_Company_ID_ As Int32 = CInt(CurrentCompanyInfo_.RowID)

                ' The column-name array and the value array are handed to the builder in matching
                ' order. Adding a column means putting its name and its value at the same position
                ' in both.
                Dim Parameters_() As Object = New Object() {GN_Company_ID, Barcode, CM_Good_ID, CM_CodingSystems_ID, RowDesc, UniqueIdentifierValue}
                Dim ParametersValue_() As Object = New Object() {GN_Company_ID_, Barcode_, CM_Good_ID_, CM_CodingSystems_ID_, RowDesc_, UniqueIdentifierValue_}

                SQLC = SQL_Builder.Build_Insert_Command(TableName_, Parameters_, ParametersValue_)
                SQLC.Connection = Connection_
                SQLC.Transaction = Transaction_
                ' Timeout is in seconds: writes allow 300, while the read methods allow 2000.
                SQLC.CommandTimeout = 300
                SQLC.ExecuteNonQuery()

                ' Reached only when ExecuteNonQuery returned without an exception.
                Read_ = True

            Catch ex As SqlClient.SqlException
                ' For a SqlException, ErrNumber holds the VB error number and the exception's
                ' ErrorCode joined as "number/code". Other exceptions store only Err.Number.
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Insert_"

            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Insert_"
            Finally
                ' Runs on success and failure alike. The connection belongs to the caller and
                ' stays open.
                SQLC.Dispose()
            End Try

            Return Read_
        End Function
#End Region

#Region " Update "
        ''' <summary>
        ''' Changes Barcode and RowDesc of the code identified by good and coding system; the key
        ''' columns themselves are never changed. Zero matching rows still counts as success and
        ''' returns True.
        ''' </summary>
        Public Function Update_(ByVal CM_Good_ID_ As Int64, _
                                       ByVal CM_CodingSystems_ID_ As Int64, _
                                       ByVal Barcode_ As String, ByVal RowDesc_ As String) As Boolean
            Dim Read_ As Boolean = False
            Dim SQLC As New SQLClient.SqlCommand
            Try

                ' Only these two columns are handed to the builder as values to write. The key
                ' values travel separately through the filter parameters added below.
                Dim Parameters_() As Object = New Object() {Barcode, RowDesc}
                Dim ParametersValue_() As Object = New Object() {Barcode_, RowDesc_}

                ' The parameter names in this filter must match the two AddWithValue calls below
                ' exactly, or the server rejects the command for an undeclared variable.
                SQLC = SQL_Builder.Build_Update_Command(TableName_, Parameters_, ParametersValue_, _
                "(CM_Good_ID = @CM_Good_ID and CM_CodingSystems_ID = @CM_CodingSystems_ID)")
                SQLC.Connection = Connection_
                SQLC.Transaction = Transaction_
                SQLC.CommandTimeout = 300
                With SQLC
                    .Parameters.AddWithValue("@CM_Good_ID", CM_Good_ID_)
                    .Parameters.AddWithValue("@CM_CodingSystems_ID", CM_CodingSystems_ID_)
                End With

                SQLC.ExecuteNonQuery()

                Read_ = True

            Catch ex As SqlClient.SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Update_"

            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Update_"
            Finally
                SQLC.Dispose()
            End Try

            Return Read_
        End Function

#End Region

#Region " Delete "
        ''' <summary>
        ''' Only CM_Good_ID is given to the builder, with no coding system or company. Returns True
        ''' even when no row was deleted.
        ''' </summary>
        Public Function Delete_(ByVal CM_Good_ID_ As Int64) As Boolean
            Dim Read_ As Boolean = False
            Dim SQLC As New SQLClient.SqlCommand
            Try

                Dim Parameters_() As Object = New Object() {CM_Good_ID}
                Dim ParametersValue_() As Object = New Object() {CM_Good_ID_}

                SQLC = SQL_Builder.Build_Delete_Command(TableName_, Parameters_, ParametersValue_)
                SQLC.Connection = Connection_
                SQLC.Transaction = Transaction_
                SQLC.CommandTimeout = 300
                SQLC.ExecuteNonQuery()

                Read_ = True

            Catch ex As SqlClient.SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Delete_"

            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Delete_"
            Finally
                SQLC.Dispose()
            End Try

            Return Read_
        End Function

#End Region

#Region " Select "
        ''' <summary>
        ''' Runs on its own connection from CnString, outside Transaction_, so it does not take part
        ''' in the caller's pending writes. Returns the matching row as a DataTable, or no rows for
        ''' an unknown RowID.
        ''' </summary>
        Public Function Select_By_RowID(ByVal RowID_ As Int64) As DataTable
            Dim DataSet_ As New DataSet
            Dim SQLDA As New SqlClient.SqlDataAdapter
            Dim SQLCN As New SqlClient.SqlConnection(CnString)
            Dim SQLC As New SqlClient.SqlCommand

            Try
                SQLCN.Open()

                SQLC = SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
                SQLC.Connection = SQLCN
                ' Reads allow 2000 seconds, far longer than the 300 used by the writes.
                SQLC.CommandTimeout = 2000
                With SQLC
                    .Parameters.AddWithValue("@RowID", RowID_)
                End With
                SQLDA.SelectCommand = SQLC
                SQLDA.Fill(DataSet_)

            Catch ex As SqlClient.SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"

            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
            Finally
                SQLC.Dispose()
                SQLDA.Dispose()
                ' The connection opened in this method is closed here on every path, including
                ' when Open or Fill failed.
                If SQLCN.State = ConnectionState.Open Then SQLCN.Close()
            End Try

            ' When Open or Fill fails, no table is added to DataSet_, so an empty DataTable is
            ' returned instead of throwing on Tables(0). Callers can tell a failure from an empty
            ' result only through Err_.
            If DataSet_.Tables.Count = 0 Then Return New DataTable
            Return DataSet_.Tables(0)
        End Function

        ''' <summary>
        ''' Lists every active coding system of the current company, each with this good's code in
        ''' it if one is stored.
        ''' </summary>
        Public Function Select_All(ByVal CM_Good_ID_ As Int64, ByVal Where_ As String) As DataTable
            Dim DataSet_ As New DataSet

            Dim SQLDA As New SqlClient.SqlDataAdapter
            Dim SQLCN As New SqlClient.SqlConnection(CnString)
            Dim SQLC As New SqlClient.SqlCommand

            Try
                Dim Select_Statement_1 As String = ""
                Dim Query As String = ""

                Select_Statement_1 = ""
                Select_Statement_1 &= "SELECT A.RowID AS CM_CodingSystems_ID" & vbCrLf
                Select_Statement_1 &= ",A.RowName AS CM_CodingSystems_ID_N" & vbCrLf
                Select_Statement_1 &= ",GC.RowID" & vbCrLf
                Select_Statement_1 &= ",GC.Barcode" & vbCrLf
                Select_Statement_1 &= ",GC.RowDesc" & vbCrLf
                Select_Statement_1 &= "FROM CM_CodingSystems A" & vbCrLf
                ' The CM_Good_ID test sits in the ON clause rather than in WHERE, so systems
                ' without a code for this good still appear, with NULL RowID, Barcode and RowDesc.
                ' Example: three active systems and one stored code give three rows, two of them
                ' with NULL code columns.
                Select_Statement_1 &= "LEFT JOIN CM_GoodCodes GC ON A.RowID = GC.CM_CodingSystems_ID AND GC.CM_Good_ID = @CM_Good_ID" & vbCrLf
                Select_Statement_1 &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                Select_Statement_1 &= "AND (A.IsActive=1)" & vbCrLf
                Select_Statement_1 &= "" & vbCrLf

                Query = ""
                ' READ UNCOMMITTED lets the read go ahead without waiting on locks held by other
                ' transactions. It can therefore return rows that those transactions later roll
                ' back.
                Query &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                Query &= "SELECT * FROM " & vbCrLf
                ' Wrapping the inner select as derived table Q lets Where_ filter on the output
                ' names CM_CodingSystems_ID, CM_CodingSystems_ID_N, RowID, Barcode and RowDesc
                ' instead of on table aliases.
                Query &= "(" & Select_Statement_1 & ")Q" & vbCrLf
                Query &= "WHERE (1=1) " & vbCrLf
                ' Where_ is appended verbatim after WHERE (1=1), so it must be empty or start with
                ' AND or OR, for example "AND Barcode IS NULL".
                Query &= Where_ & vbCrLf
                Query &= "" & vbCrLf

                SQLCN.Open()

                SQLC.Connection = SQLCN
                SQLC.CommandTimeout = 2000
                SQLC.CommandType = CommandType.Text
                SQLC.CommandText = Query
                With SQLC
                    .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@CM_Good_ID", CM_Good_ID_)
                End With
                SQLDA.SelectCommand = SQLC
                SQLDA.Fill(DataSet_)

            Catch ex As SqlClient.SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Select_All"

            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Select_All"
            Finally
                SQLC.Dispose()
                SQLDA.Dispose()
                If SQLCN.State = ConnectionState.Open Then SQLCN.Close()
            End Try

            If DataSet_.Tables.Count = 0 Then Return New DataTable
            Return DataSet_.Tables(0)
        End Function

        ''' <summary>
        ''' Returns True when no code of another good in the current company already uses this
        ''' barcode. Codes of the same good are excluded, so saving a good's own existing barcode
        ''' again passes.
        ''' </summary>
        Public Function IsUnique_Barcode(ByVal Barcode_ As String, ByVal CM_Good_ID_ As Int64) As Boolean
            Dim Read_ As Boolean = False
            Dim SQLCN As New SqlClient.SqlConnection(CnString)
            Dim SQLC As New SqlClient.SqlCommand

            Try
                Dim Query_ As String = ""
                Query_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                Query_ &= "SELECT COUNT(*) " & vbCrLf
                Query_ &= "FROM CM_GoodCodes A" & vbCrLf
                Query_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                ' The three OR tests are grouped in parentheses so the company and CM_Good_ID
                ' conditions apply to all of them. The extra values are Barcode_ passed through
                ' Validating.GetFarsi and Validating.GetArabic, so a stored barcode equal to
                ' either converted form also counts as a clash.
                Query_ &= "AND ((A.Barcode = @Barcode)" & vbCrLf
                Query_ &= "OR (A.Barcode = @Barcode_Farsi)" & vbCrLf
                Query_ &= "OR (A.Barcode = @Barcode_Arabic))" & vbCrLf
                ' Excludes every code of the given good in any coding system, not just one row.
                Query_ &= "AND (A.CM_Good_ID <> @CM_Good_ID)" & vbCrLf
                Query_ &= "" & vbCrLf

                SQLCN.Open()

                SQLC.Connection = SQLCN
                SQLC.CommandTimeout = 2000
                SQLC.CommandType = CommandType.Text
                SQLC.CommandText = Query_
                With SQLC
                    .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@Barcode", Barcode_)
                    .Parameters.AddWithValue("@Barcode_Farsi", Validating.GetFarsi(Barcode_))
                    .Parameters.AddWithValue("@Barcode_Arabic", Validating.GetArabic(Barcode_))
                    .Parameters.AddWithValue("@CM_Good_ID", CM_Good_ID_)
                End With
                ' The count from ExecuteScalar goes through GetNumericValue with 0 as the
                ' fallback, then through CLng. A count of zero gives True and any other count
                ' gives False.
                If CLng(GetNumericValue(SQLC.ExecuteScalar, 0D)) = 0 Then
                    Read_ = True
                Else
                    Read_ = False
                End If

            Catch ex As SqlClient.SqlException
                ' On any failure Read_ keeps its initial False, so a database error reports the
                ' barcode as not unique.
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "IsUnique_Barcode"

            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "IsUnique_Barcode"
            Finally
                SQLC = Nothing
                If SQLCN.State = ConnectionState.Open Then SQLCN.Close()
            End Try

            Return Read_
        End Function

        ''' <summary>
        ''' True when at least one code row exists for this good and coding system in the current
        ''' company. Insert_ and Update_ don't perform this check themselves.
        ''' </summary>
        Public Function IsExist_(ByVal CM_Good_ID_ As Int64, ByVal CM_CodingSystems_ID_ As Int64) As Boolean
            Dim Read_ As Boolean = False
            Dim SQLCN As New SqlClient.SqlConnection(CnString)
            Dim SQLC As New SqlClient.SqlCommand

            Try
                Dim Query_ As String = ""
                Query_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                Query_ &= "SELECT COUNT(*) " & vbCrLf
                Query_ &= "FROM CM_GoodCodes A" & vbCrLf
                Query_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                Query_ &= "AND (A.CM_Good_ID = @CM_Good_ID)" & vbCrLf
                Query_ &= "AND (A.CM_CodingSystems_ID = @CM_CodingSystems_ID)" & vbCrLf
                Query_ &= "" & vbCrLf

                SQLCN.Open()

                SQLC.Connection = SQLCN
                SQLC.CommandTimeout = 2000
                SQLC.CommandType = CommandType.Text
                SQLC.CommandText = Query_
                With SQLC
                    .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@CM_Good_ID", CM_Good_ID_)
                    .Parameters.AddWithValue("@CM_CodingSystems_ID", CM_CodingSystems_ID_)
                End With

                ' Any count above zero is True. On an error Read_ stays False, so a failure reads
                ' as "does not exist".
                If CLng(GetNumericValue(SQLC.ExecuteScalar, 0D)) > 0 Then
                    Read_ = True
                Else
                    Read_ = False
                End If

            Catch ex As SqlClient.SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "IsExist_"

            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "IsExist_"
            Finally
                SQLC = Nothing
                If SQLCN.State = ConnectionState.Open Then SQLCN.Close()
            End Try

            Return Read_
        End Function

        ''' <summary>
        ''' Finds goods through their codes in the current company, returning the good's RowID, the
        ''' Barcode, CM_CodingSystems_ID and the good's RowName. A good with several matching codes
        ''' appears once per code.
        ''' </summary>
        Public Function SearchBarcode(ByVal Barcode_ As String, _
                                                        ByVal CanPurchase_ As ERP_Common.Enums.BolThreeState, _
                                                        ByVal CanSale_ As ERP_Common.Enums.BolThreeState, _
                                                        ByVal IsActive_ As ERP_Common.Enums.IsActive, _
                                                        ByVal IsExactlyEqual_ As Boolean, _
                                                        ByVal Where_ As String) As DataTable
            Dim DataSet_ As New DataSet
            Dim SQLDA As New SqlClient.SqlDataAdapter
            Dim SQLCN As New SqlClient.SqlConnection(CnString)
            Dim SQLC As New SqlClient.SqlCommand

            Try
                Dim IsActive_Condition_Statement_1 As String = ""
                Dim Select_Statement_1 As String = ""
                Dim Query As String = ""

                ' Any IsActive_ value other than these three leaves the condition empty, which has
                ' the same effect as ALL_.
                Select Case IsActive_
                    Case ERP_Common.Enums.IsActive.ALL_
                        IsActive_Condition_Statement_1 = ""

                    Case ERP_Common.Enums.IsActive.Active_
                        IsActive_Condition_Statement_1 = "and (G.IsActive=1)"

                    Case ERP_Common.Enums.IsActive.DeActive_
                        IsActive_Condition_Statement_1 = "and (G.IsActive=0)"
                End Select

                Select_Statement_1 = ""
                Select_Statement_1 &= "SELECT" & vbCrLf
                Select_Statement_1 &= "G.RowID " & vbCrLf
                Select_Statement_1 &= ",A.Barcode" & vbCrLf
                Select_Statement_1 &= ",A.CM_CodingSystems_ID" & vbCrLf
                Select_Statement_1 &= ",G.RowName" & vbCrLf
                Select_Statement_1 &= "FROM CM_GoodCodes A" & vbCrLf
                Select_Statement_1 &= "INNER JOIN CM_Good G ON A.CM_Good_ID = G.RowID" & vbCrLf
                Select_Statement_1 &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                ' A BolThreeState other than True_ or False_ adds no CanPurchase test, so goods of
                ' both kinds are returned. CanSale_ below follows the same rule.
                If CanPurchase_ = ERP_Common.Enums.BolThreeState.True_ Then
                    Select_Statement_1 &= "AND (G.CanPurchase = 1)" & vbCrLf
                ElseIf CanPurchase_ = ERP_Common.Enums.BolThreeState.False_ Then
                    Select_Statement_1 &= "AND (G.CanPurchase = 0)" & vbCrLf
                End If
                If CanSale_ = ERP_Common.Enums.BolThreeState.True_ Then
                    Select_Statement_1 &= "AND (G.CanSale = 1)" & vbCrLf
                ElseIf CanSale_ = ERP_Common.Enums.BolThreeState.False_ Then
                    Select_Statement_1 &= "AND (G.CanSale = 0)" & vbCrLf
                End If
                If IsExactlyEqual_ Then
                    ' Exact match: "123" finds only a stored "123".
                    Select_Statement_1 &= "AND (A.Barcode = @Barcode)" & vbCrLf
                Else
                    ' Contains match: "123" finds "123", "A1234" and "0123". The parameter value
                    ' is used as given, so % or _ inside Barcode_ act as LIKE wildcards.
                    Select_Statement_1 &= "AND (A.Barcode LIKE N'%' + @Barcode + '%')" & vbCrLf
                End If
                ' The active filter refers to G, so it has to stay inside the inner select where
                ' CM_Good is joined; outside Q, only the four selected columns are visible.
                Select_Statement_1 &= IsActive_Condition_Statement_1 & vbCrLf
                Select_Statement_1 &= "" & vbCrLf

                Query = ""
                Query &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                Query &= "SELECT * FROM " & vbCrLf
                Query &= "(" & Select_Statement_1 & ")Q" & vbCrLf
                Query &= "WHERE (1=1) " & vbCrLf
                ' Where_ is appended verbatim after WHERE (1=1). It can test only Q's columns
                ' RowID, Barcode, CM_CodingSystems_ID and RowName, and must be empty or start with
                ' AND or OR.
                Query &= Where_ & vbCrLf
                Query &= "" & vbCrLf

                SQLCN.Open()

                SQLC.Connection = SQLCN
                SQLC.CommandTimeout = 2000
                SQLC.CommandType = CommandType.Text
                SQLC.CommandText = Query
                With SQLC
                    .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@Barcode", Barcode_)
                End With
                SQLDA.SelectCommand = SQLC
                SQLDA.Fill(DataSet_)

            Catch ex As SqlClient.SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "SearchBarcode"

            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "SearchBarcode"
            Finally
                SQLC.Dispose()
                SQLDA.Dispose()
                If SQLCN.State = ConnectionState.Open Then SQLCN.Close()
            End Try

            If DataSet_.Tables.Count = 0 Then Return New DataTable
            Return DataSet_.Tables(0)
        End Function

        ''' <summary>
        ''' Returns the good's code in the company's default coding system. Returns an empty string
        ''' when there is no such code or when the query fails.
        ''' </summary>
        Public Function Get_Barcode(ByVal CM_Good_ID_ As Int64) As String
            Dim Read_ As String = ""
            Dim SQLCN As New SqlClient.SqlConnection(CnString)
            Dim SQLC As New SqlClient.SqlCommand

            Try
                Dim Query_ As String = ""
                Query_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                Query_ &= "SELECT A.Barcode" & vbCrLf
                Query_ &= "FROM CM_GoodCodes A" & vbCrLf
                Query_ &= "WHERE (A.CM_Good_ID = @CM_Good_ID)" & vbCrLf
                ' The subquery must yield at most one row. With no default system it gives NULL
                ' and nothing matches. With two default systems SQL Server raises an error, which
                ' is caught and leaves Read_ empty.
                Query_ &= "AND (A.CM_CodingSystems_ID = (SELECT CS.RowID FROM CM_CodingSystems CS WHERE (CS.IsDefault = 1) AND(CS.GN_Company_ID = @GN_Company_ID) ))" & vbCrLf
                Query_ &= "AND(A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                Query_ &= "" & vbCrLf

                SQLCN.Open()

                SQLC.Connection = SQLCN
                SQLC.CommandTimeout = 2000
                SQLC.CommandType = CommandType.Text
                SQLC.CommandText = Query_
                With SQLC
                    .Parameters.AddWithValue("@CM_Good_ID", CM_Good_ID_)
                    .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                End With
                ' If several codes match, ExecuteScalar takes only the first column of the first
                ' row. A missing row yields Nothing, which goes to GetStringValue with "" as the
                ' fallback.
                Read_ = GetStringValue(SQLC.ExecuteScalar, "")

            Catch ex As SqlClient.SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Get_Barcode"

            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Get_Barcode"
            Finally
                ' The connection opened above is closed here on every path.
                SQLC = Nothing
                If SQLCN.State = ConnectionState.Open Then SQLCN.Close()
            End Try

            Return Read_
        End Function
#End Region

    End Class
End Namespace
