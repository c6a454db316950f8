' Reads and writes price list detail lines in the SL_PriceListD table, where each line sets a unit
' price for a good, measure unit and quantity range, optionally narrowed by technical number and
' person category. Insert_, Update_, Delete_ and Delete_By_H run their commands on the Connection
' and Transaction held by the instance, so callers must supply these through the constructor or
' properties and commit or roll back themselves. The read and check methods ignore those members
' and each open a short-lived connection from CnString. Every method records failures in Err_; the
' write and check methods then return False or -1, while the two Select methods record and
' rethrow. Delete_By_H gets its rows from Select_All and removes them one by one through Delete_.
Option Explicit On

Imports System.Data.SqlClient
Imports ERP_Common
Imports ERP_Common.PublicVariables
Imports WelmeviaLibrary.WelmeviaSQL
Imports WelmeviaLibrary.WelmeviaValidation
Imports WelmeviaLibrary.WelmeviaValidation.Validating
Namespace Sale
    Public Class SL_PriceListD
        ''' <summary>
        ''' Prefixed to the method name in Err_.ErrRutine so a recorded error shows which routine
        ''' filled it.
        ''' </summary>
        Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Sale.SL_PriceListD."
        Public Const TableName_ As String = "SL_PriceListD"

        ''' <summary>
        ''' Column names serve as field lists for SQL_Builder and as keys when reading DataTable
        ''' rows, as Delete_By_H does with RowID.
        ''' </summary>
        Public Const RowID As String = "RowID"
        Public Const GN_Company_ID As String = "GN_Company_ID"
        Public Const SL_PriceListH_ID As String = "SL_PriceListH_ID"
        Public Const CM_Good_ID As String = "CM_Good_ID"
        Public Const CM_GoodTechnicalNoH_ID As String = "CM_GoodTechnicalNoH_ID"
        Public Const CM_MeasureUnit_ID As String = "CM_MeasureUnit_ID"
        Public Const GN_PersonCategory_ID As String = "GN_PersonCategory_ID"
        Public Const QuantityFrom As String = "QuantityFrom"
        Public Const QuantityTo As String = "QuantityTo"
        Public Const UnitPrice As String = "UnitPrice"
        Public Const RowDesc As String = "RowDesc"
        Public Const UniqueIdentifierValue As String = "UniqueIdentifierValue"


        ''' <summary>
        ''' Only the write methods attach these to their commands; the reads open their own
        ''' connections and never join this transaction.
        ''' </summary>
        Private Transaction_ As SqlTransaction
        Private Connection_ As SqlConnection

        Public Property Transaction() As SqlTransaction
            Get
                Return Transaction_
            End Get
            Set(ByVal Value As SqlTransaction)
                Transaction_ = Value
            End Set
        End Property

        Public Property Connection() As SqlConnection
            Get
                Return Connection_
            End Get
            Set(ByVal Value As SqlConnection)
                Connection_ = Value
            End Set
        End Property
        Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
            Transaction_ = _Transaction
            Connection_ = _Connection
        End Sub
        ''' <summary>
        ''' Leaves Connection_ and Transaction_ as Nothing, which suits the read methods; the write
        ''' methods then execute without a connection, fail, and return False with Err_ filled.
        ''' </summary>
        Public Sub New()

        End Sub

        ''' <summary>
        ''' Returns True once the insert has executed; any exception is caught, stored in Err_ and
        ''' turned into False, with nothing rethrown.
        ''' </summary>
        Public Function Insert_(ByVal SL_PriceListH_ID_ As Long, ByVal CM_Good_ID_ As Long, ByVal CM_GoodTechnicalNoH_ID_ As Object, ByVal GN_PersonCategory_ID_ As Object, ByVal CM_MeasureUnit_ID_ As Long, ByVal QuantityFrom_ As Decimal, ByVal QuantityTo_ As Decimal, ByVal UnitPrice_ As Decimal, ByVal RowDesc_ As String, ByVal UniqueIdentifierValue_ As String) As Boolean
            Dim ReturnValue As Boolean = False
            Dim Command As New SqlCommand
            Try
                ' -1 means "none" for these two optional keys and is stored as NULL, which is why
                ' the parameters are typed Object and can hold DBNull; any other value, including
                ' 0, is stored as given.
                If CM_GoodTechnicalNoH_ID_ = -1 Then CM_GoodTechnicalNoH_ID_ = DBNull.Value
                If GN_PersonCategory_ID_ = -1 Then GN_PersonCategory_ID_ = DBNull.Value

                ' The company comes from the current session, not from a parameter, and
                ' IsExist_CM_Good_ID later filters lines by this same company id.
                Dim Previous_RowID As Integer = CurrentCompanyInfo_.RowID

                ' Names and values are paired by position, so both arrays must keep the same order
                ' and length; RowID is not supplied by this insert.
                Dim ListOfFieldNames As Object() = {GN_Company_ID, SL_PriceListH_ID, CM_Good_ID, CM_GoodTechnicalNoH_ID, _
                                                    CM_MeasureUnit_ID, GN_PersonCategory_ID, QuantityFrom, QuantityTo, _
                                                    UnitPrice, RowDesc, UniqueIdentifierValue}

                Dim ListOfValues As Object() = {Previous_RowID, SL_PriceListH_ID_, CM_Good_ID_, CM_GoodTechnicalNoH_ID_, _
                                                    CM_MeasureUnit_ID_, GN_PersonCategory_ID_, QuantityFrom_, QuantityTo_, _
                                                    UnitPrice_, RowDesc_, UniqueIdentifierValue_}


                Command = SQL_Builder.Build_Insert_Command(TableName_, ListOfFieldNames, ListOfValues)

                Command.Connection = Connection_
                Command.Transaction = Transaction_
                Command.CommandTimeout = 300

                ' The affected row count is not checked; reaching the next line only means no
                ' exception occurred.
                Command.ExecuteNonQuery()

                ReturnValue = True
            Catch ex As SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Insert_"
            Catch r As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Insert_"
            Finally
                Command.Dispose()
            End Try
            Return ReturnValue
        End Function
        ''' <summary>
        ''' Applies the same -1 to NULL rule as Insert_, but leaves the header, company and
        ''' UniqueIdentifierValue of the line unchanged.
        ''' </summary>
        Public Function Update_(ByVal RowID_ As Long, ByVal CM_Good_ID_ As Long, ByVal CM_GoodTechnicalNoH_ID_ As Object, ByVal GN_PersonCategory_ID_ As Object, ByVal CM_MeasureUnit_ID_ As Long, ByVal QuantityFrom_ As Decimal, ByVal QuantityTo_ As Decimal, ByVal UnitPrice_ As Decimal, ByVal RowDesc_ As String) As Boolean
            Dim ReturnValue As Boolean = False
            Dim Command As New SqlCommand
            Try
                If CM_GoodTechnicalNoH_ID_ = -1 Then CM_GoodTechnicalNoH_ID_ = DBNull.Value
                If GN_PersonCategory_ID_ = -1 Then GN_PersonCategory_ID_ = DBNull.Value

                Dim ListOfFieldNames As Object() = {CM_Good_ID, CM_GoodTechnicalNoH_ID, CM_MeasureUnit_ID, GN_PersonCategory_ID, QuantityFrom, QuantityTo, _
                                                    UnitPrice, RowDesc}
                Dim ListOfValues As Object() = {CM_Good_ID_, CM_GoodTechnicalNoH_ID_, CM_MeasureUnit_ID_, GN_PersonCategory_ID_, QuantityFrom_, QuantityTo_, _
                                                    UnitPrice_, RowDesc_}

                ' The filter refers to @RowID, which the builder does not supply, so the parameter
                ' is added below before execution; if no line has that RowID nothing changes and
                ' the method still returns True.
                Command = SQL_Builder.Build_Update_Command(TableName_, ListOfFieldNames, ListOfValues, "(RowID = @RowID)")

                Command.Connection = Connection_
                Command.Transaction = Transaction_
                Command.CommandTimeout = 300

                Command.Parameters.AddWithValue("@RowID", RowID_)

                Command.ExecuteNonQuery()

                ReturnValue = True
            Catch ex As SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Update_"
            Catch r As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Update_"
            Finally
                Command.Dispose()
            End Try
            Return ReturnValue
        End Function
        ''' <summary>
        ''' Deletes the line whose RowID matches, using the builder with a single field and value
        ''' pair; a RowID that matches no line still returns True, since the affected count is
        ''' ignored.
        ''' </summary>
        Public Function Delete_(ByVal RowID_ As Long) As Boolean
            Dim ReturnValue As Boolean = False
            Dim Command As New SqlCommand
            Try

                Dim ListOfFieldNames As Object() = {RowID}
                Dim ListOfValues As Object() = {RowID_}

                Command = SQL_Builder.Build_Delete_Command(TableName_, ListOfFieldNames, ListOfValues)

                Command.Connection = Connection_
                Command.Transaction = Transaction_
                Command.CommandTimeout = 300

                Command.ExecuteNonQuery()

                ReturnValue = True
            Catch ex As SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Delete_"
            Catch r As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Delete_"
            Finally
                Command.Dispose()
            End Try
            Return ReturnValue
        End Function
        ''' <summary>
        ''' Reads the header's lines through Select_All on a separate connection, then deletes each
        ''' one inside the instance transaction; a rethrow from Select_All is caught here, so the
        ''' method returns False with Err_ filled.
        ''' </summary>
        Public Function Delete_By_H(ByVal SL_PriceListH_ID_ As Long) As Boolean
            Dim ReturnValue As Boolean = False
            Try
                Dim Dt As DataTable = Select_All(SL_PriceListH_ID_, "")

                For i As Integer = 0 To Dt.Rows.Count - 1
                    ' A missing RowID becomes -1 and is passed on to Delete_ as it stands.
                    Dim RowID_ As Long = GetNumericValue(Dt.Rows(i).Item(SL_PriceListD.RowID), -1)

                    If Me.Delete_(RowID_) = False Then
                        ' Stops at the first failed delete and skips ReturnValue = True; earlier
                        ' deletes stay pending in the transaction. With three lines where the
                        ' second fails, the first is deleted, the third is untouched, and False is
                        ' returned, so undoing it is left to the caller's rollback.
                        GoTo ExitHandler
                    End If

                Next


                ReturnValue = True
            Catch ex As SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Delete_By_H"
            Catch r As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Delete_By_H"
            End Try
ExitHandler:
            Return ReturnValue
        End Function

        ''' <summary>
        ''' Unlike the write methods, this rethrows after filling Err_, so callers must catch; when
        ''' no line matches, an empty table is returned.
        ''' </summary>
        Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable
            Dim BindingDataSet_ As New DataSet
            Dim DataAdapter As New SqlDataAdapter
            Dim Connection As New SqlConnection(CnString)
            Dim Command As New SqlCommand

            Try
                Connection.Open()

                Command = SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
                Command.Connection = Connection
                ' Reads allow 2000 seconds, against 300 for the write commands.
                Command.CommandTimeout = 2000
                Command.Parameters.AddWithValue("@RowID", RowID_)

                DataAdapter.SelectCommand = Command
                DataAdapter.Fill(BindingDataSet_)
            Catch ex As SqlException
                Err_.ErrDesc = ex.Message()
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode()
                Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
                Throw
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
                Throw
            Finally
                Command.Dispose()
                DataAdapter.Dispose()
                ' Closing in Finally releases the connection both on success and when the
                ' exception is rethrown.
                If Connection.State = ConnectionState.Open Then Connection.Close()
            End Try
            Return BindingDataSet_.Tables(0)
        End Function
        ''' <summary>
        ''' Returns a header's lines with display columns from the lookup tables. Where_ is appended
        ''' verbatim after WHERE (1=1), so it must start with AND or be empty, and it may use any
        ''' column of the derived table Q, including aliases such as CM_Good_ID_N.
        ''' </summary>
        Public Function Select_All(ByVal SL_PriceListH_ID_ As Long, ByVal Where_ As String) As DataTable
            Dim BindingDataSet_ As New DataSet
            Dim DataAdapter As New SqlDataAdapter
            Dim Connection As New SqlConnection(CnString)
            Dim Command As New SqlCommand
            Try
                Dim sql_GetCodingSystem As String = ""

                ' Puts the company's default coding system into a variable; if the company has
                ' none, the variable stays NULL, the GC join matches nothing and Barcode comes
                ' back NULL, and if several are marked default one of them is used.
                sql_GetCodingSystem &= "DECLARE @CM_CodingSystems_ID AS INT" & ControlChars.CrLf
                sql_GetCodingSystem &= "SELECT @CM_CodingSystems_ID = CS.RowID" & ControlChars.CrLf
                sql_GetCodingSystem &= "FROM CM_CodingSystems CS" & ControlChars.CrLf
                sql_GetCodingSystem &= "WHERE (CS.IsDefault = 1)" & ControlChars.CrLf
                sql_GetCodingSystem &= "AND (CS.GN_Company_ID = @GN_Company_ID)" & ControlChars.CrLf
                sql_GetCodingSystem &= "" & ControlChars.CrLf

                Dim Sql_Select As String = ""
                Sql_Select &= "SELECT A.*" & ControlChars.CrLf
                Sql_Select &= ",GC.Barcode" & ControlChars.CrLf
                Sql_Select &= ",G.RowName AS CM_Good_ID_N" & ControlChars.CrLf
                Sql_Select &= ",MU.RowName AS CM_MeasureUnit_ID_N" & ControlChars.CrLf
                Sql_Select &= ",GTNH.TechnicalNo" & ControlChars.CrLf
                ' Suffix _C marks a code column and _N a name column, taken here from the person
                ' category.
                Sql_Select &= ",PC.FullRowCode AS GN_PersonCategory_ID_C" & ControlChars.CrLf
                Sql_Select &= ",PC.FullRowName AS GN_PersonCategory_ID_N" & ControlChars.CrLf

                Sql_Select &= "FROM SL_PriceListD A " & ControlChars.CrLf
                Sql_Select &= "LEFT JOIN CM_Good G ON A.CM_Good_ID = G.RowID" & ControlChars.CrLf
                ' A good with more than one code in the default coding system yields one result
                ' row per code, so a line can appear more than once.
                Sql_Select &= "LEFT JOIN CM_GoodCodes GC ON A.CM_Good_ID = GC.CM_Good_ID AND GC.CM_CodingSystems_ID = @CM_CodingSystems_ID" & ControlChars.CrLf
                Sql_Select &= "LEFT JOIN CM_MeasureUnit MU ON A.CM_MeasureUnit_ID = MU.RowID" & ControlChars.CrLf
                Sql_Select &= "LEFT JOIN CM_GoodTechnicalNoH GTNH ON A.CM_GoodTechnicalNoH_ID = GTNH.RowID" & ControlChars.CrLf
                Sql_Select &= "LEFT JOIN GN_PersonCategory PC ON A.GN_PersonCategory_ID = PC.RowID" & ControlChars.CrLf

                Sql_Select &= "WHERE (A.SL_PriceListH_ID = @SL_PriceListH_ID)" & ControlChars.CrLf

                Sql_Select &= "" & ControlChars.CrLf

                Dim SqlText As String = ""
                ' Applies to the whole batch and lets it read rows from transactions not yet
                ' committed, while Select_All itself never joins the instance transaction.
                SqlText &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & ControlChars.CrLf

                SqlText &= sql_GetCodingSystem & ControlChars.CrLf

                SqlText &= "SELECT * FROM " & ControlChars.CrLf

                ' Wrapping the query as derived table Q is what lets Where_ filter on the joined
                ' aliases rather than only on SL_PriceListD columns.
                SqlText &= "(" & Sql_Select & ")Q" & ControlChars.CrLf

                SqlText &= "WHERE (1=1) " & ControlChars.CrLf
                SqlText &= Where_ & ControlChars.CrLf
                SqlText &= "" & ControlChars.CrLf

                Connection.Open()

                Command.Connection = Connection
                Command.CommandTimeout = 2000
                Command.CommandType = CommandType.Text
                Command.CommandText = SqlText
                With Command
                    .Parameters.AddWithValue("@SL_PriceListH_ID", SL_PriceListH_ID_)
                    ' The company only selects the coding system; the lines themselves are
                    ' filtered by header alone, not by company.
                    .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)

                End With

                DataAdapter.SelectCommand = Command
                DataAdapter.Fill(BindingDataSet_)
            Catch ex As SqlException
                Err_.ErrDesc = ex.Message()
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode()
                Err_.ErrRutine = ClassFullName_ & "Select_All"
                Throw
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Select_All"
                Throw
            Finally
                Command.Dispose()
                DataAdapter.Dispose()
                If Connection.State = ConnectionState.Open Then Connection.Close()
            End Try
            Return BindingDataSet_.Tables(0)
        End Function
        ''' <summary>
        ''' Returns the header id of a line, or -1 when the row is missing or the query fails, with
        ''' Err_ filled in that case; -1 is both the starting value and the fallback given to
        ''' GetNumericValue.
        ''' </summary>
        Public Function Get_SL_PriceListH_ID(ByVal RowID_ As Long) As Long
            Dim Return_Value As Long = -1
            Dim Connection As New SqlConnection(CnString)
            Dim Command As New SqlCommand
            Try

                Dim SqlText As String = ""

                SqlText &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & ControlChars.CrLf
                SqlText &= "SELECT SL_PriceListH_ID " & ControlChars.CrLf
                SqlText &= "FROM SL_PriceListD A" & ControlChars.CrLf
                SqlText &= "WHERE (A.RowID = @RowID)" & ControlChars.CrLf
                SqlText &= "" & ControlChars.CrLf

                Connection.Open()

                Command.Connection = Connection
                Command.CommandTimeout = 2000
                Command.CommandType = CommandType.Text
                Command.CommandText = SqlText
                Command.Parameters.AddWithValue("@RowID", RowID_)

                Return_Value = CType(GetNumericValue(Command.ExecuteScalar, -1), Long)

            Catch ex As SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Get_SL_PriceListH_ID"
            Catch Ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Get_SL_PriceListH_ID"
            Finally
                ' The command is released by dropping the reference, and the connection is closed
                ' whether or not the query succeeded.
                Command = Nothing
                If Connection.State = ConnectionState.Open Then Connection.Close()
            End Try
            Return Return_Value
        End Function

        ''' <summary>
        ''' True when another line of the same list, company, good, technical number, unit and
        ''' person category has a quantity range overlapping the given range, ends included. Pass -1
        ''' for a missing technical number or person category. On failure it returns False with Err_
        ''' filled.
        ''' </summary>
        Public Function IsExist_CM_Good_ID(ByVal RowID_ As Long _
                                            , ByVal SL_PriceListH_ID_ As Long _
                                            , ByVal CM_Good_ID_ As Long _
                                            , ByVal CM_GoodTechnicalNoH_ID_ As Long _
                                            , ByVal CM_MeasureUnit_ID_ As Long _
                                            , ByVal GN_PersonCategory_ID_ As Long _
                                            , ByVal QuantityFrom_ As Decimal _
                                            , ByVal QuantityTo_ As Decimal _
                                            ) As Boolean
            Dim Return_Value As Boolean = False
            Dim Connection As New SqlConnection(CnString)
            Dim Command As New SqlCommand
            Try

                Dim SqlText As String = ""

                SqlText &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & ControlChars.CrLf
                SqlText &= "SELECT COUNT(*)" & ControlChars.CrLf
                SqlText &= "FROM SL_PriceListD A" & ControlChars.CrLf
                SqlText &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & ControlChars.CrLf
                ' Excludes the line being checked, so an update passes its own RowID and a new
                ' line passes a RowID that no existing line has.
                SqlText &= "AND (A.RowID <> @RowID)"
                SqlText &= "AND (A.SL_PriceListH_ID = @SL_PriceListH_ID)" & ControlChars.CrLf
                SqlText &= "AND (A.CM_Good_ID = @CM_Good_ID)" & ControlChars.CrLf
                ' ISNULL turns a stored NULL into -1, so passing -1 matches lines without a
                ' technical number, which mirrors how Insert_ and Update_ store -1 as NULL; the
                ' person category check below follows the same rule.
                SqlText &= "AND (ISNULL(A.CM_GoodTechnicalNoH_ID,-1) = @CM_GoodTechnicalNoH_ID)" & ControlChars.CrLf
                SqlText &= "AND (A.CM_MeasureUnit_ID = @CM_MeasureUnit_ID)" & ControlChars.CrLf
                SqlText &= "AND (ISNULL(A.GN_PersonCategory_ID,-1) = @GN_PersonCategory_ID)" & ControlChars.CrLf
                ' Both ends are inclusive. With an existing range of 10 to 20, a new range of
                ' 20 to 30 counts as an overlap, because 20 falls inside 10 to 20.
                SqlText &= "AND ((@QuantityFrom <= A.QuantityTo) " & ControlChars.CrLf
                SqlText &= "	AND (@QuantityTo >= A.QuantityFrom))" & ControlChars.CrLf
                SqlText &= "" & ControlChars.CrLf

                Connection.Open()

                Command.Connection = Connection
                Command.CommandTimeout = 2000
                Command.CommandType = CommandType.Text
                Command.CommandText = SqlText
                With Command
                    .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@SL_PriceListH_ID", SL_PriceListH_ID_)
                    .Parameters.AddWithValue("@CM_Good_ID", CM_Good_ID_)
                    .Parameters.AddWithValue("@CM_GoodTechnicalNoH_ID", CM_GoodTechnicalNoH_ID_)
                    .Parameters.AddWithValue("@CM_MeasureUnit_ID", CM_MeasureUnit_ID_)
                    .Parameters.AddWithValue("@GN_PersonCategory_ID", GN_PersonCategory_ID_)
                    .Parameters.AddWithValue("@QuantityFrom", QuantityFrom_)
                    .Parameters.AddWithValue("@QuantityTo", QuantityTo_)

                    .Parameters.AddWithValue("@RowID", RowID_)
                End With

                ' The count is read as a number, with 0 as the fallback passed to GetNumericValue.
                Dim MyReader As Long = CType(GetNumericValue(Command.ExecuteScalar, 0), Long)

                ' For example, with an existing line of 10 to 20 and a checked range of 5 to 9, 5
                ' <= 20 holds but 9 >= 10 fails, so the count is 0 and False is returned.
                If MyReader > 0 Then
                    Return_Value = True
                Else
                    Return_Value = False
                End If


            Catch ex As SqlException
                Err_.ErrDesc = ex.Message()
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode()
                ' Records "IsExist_" as the routine name rather than the method's full name.
                Err_.ErrRutine = ClassFullName_ & "IsExist_"
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "IsExist_"
            Finally
                Command = Nothing
                If Connection.State = ConnectionState.Open Then Connection.Close()
            End Try
            ' An error also yields False, which matches "no overlap", so only Err_ tells a failed
            ' check from a clean one.
            Return Return_Value
        End Function

    End Class
End Namespace
