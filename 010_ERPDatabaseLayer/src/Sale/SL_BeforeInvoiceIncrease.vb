Imports System.Data.SqlClient
Imports ERP_Common
Imports WelmeviaLibrary.WelmeviaSQL
Imports WelmeviaLibrary.WelmeviaValidation
Namespace Sale
Public Class SL_BeforeInvoiceIncrease
    ''' <summary>
    ''' Prefix for the routine name written to PublicVariables.Err_.ErrRutine, so each logged error
    ''' names this class and the failing method.
    ''' </summary>
    Const ClassFullName_ As String = "ERP_DatabaseLayer.Sale.SL_BeforeInvoiceIncrease."
    Public Const TableName_ As String = "SL_BeforeInvoiceIncrease"
    ''' <summary>
    ''' Column-name constants for the table. Insert_ and Delete_ pass them to SQL_Builder as field
    ''' names.
    ''' </summary>
    Public Const RowID As String = "RowID"
    Public Const GN_Company_ID As String = "GN_Company_ID"
    Public Const SL_BeforeInvoiceH_ID As String = "SL_BeforeInvoiceH_ID"
    Public Const SL_InvoiceIncreaseType_ID As String = "SL_InvoiceIncreaseType_ID"
    Public Const SL_Fix_PercentOrPrice_ID As String = "SL_Fix_PercentOrPrice_ID"
    Public Const IncreasePercent As String = "IncreasePercent"
    Public Const IncreaseTot As String = "IncreaseTot"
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
    ''' Connection and transaction shared by Insert_ and Delete_. The parameterless constructor
    ''' leaves both Nothing, so set them through the properties before those calls. The Select and
    ''' Get methods open their own connection from PublicVariables.CnString instead.
    ''' </summary>
    Private Transaction_ As SqlTransaction
    Private Connection_ As SqlConnection
    Public Property Transaction() As SqlTransaction
        Get
            Return Me.Transaction_
        End Get
        Set(ByVal Value As SqlTransaction)
            Me.Transaction_ = Value
        End Set
    End Property
    Public Property Connection() As SqlConnection
        Get
            Return Me.Connection_
        End Get
        Set(ByVal Value As SqlConnection)
            Me.Connection_ = Value
        End Set
    End Property
    ''' <summary>
    ''' Takes the caller's open transaction and its connection, so the insert or delete and the
    ''' header update that follows run as one unit of work.
    ''' </summary>
    Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
        Me.Transaction_ = _Transaction
        Me.Connection_ = _Connection
    End Sub
    Sub New()
    End Sub
    ''' <summary>
    ''' Returns True only when both the insert and the later header update succeed. On any exception
    ''' the error goes into PublicVariables.Err_ and the result stays False, with nothing rethrown.
    ''' Callers must read Err_ to learn why.
    ''' </summary>
    Function Insert_(ByVal SL_BeforeInvoiceH_ID_ As Long _
    , ByVal SL_InvoiceIncreaseType_ID_ As Long _
    , ByVal SL_Fix_PercentOrPrice_ID_ As Integer _
    , ByVal IncreasePercent_ As Decimal _
    , ByVal IncreaseTot_ As Decimal _
    , ByVal RowDesc_ As String _
    , ByVal UniqueIdentifierValue_ As String _
    ) As Boolean
        Insert_ = False
        Dim Adapt_ As New SqlClient.SqlCommand
        Try
            ' Company, user, Farsi date and time are not parameters. They are read from the
            ' current session and clock at the moment of the call.
            Dim GN_Company_ID_ As Integer = PublicVariables.CurrentCompanyInfo_.RowID
            Dim InsertedBy_ As Integer = PublicVariables.CurrentUserInfo_.RowID
            Dim FDateInsert_ As String = WelmeviaLibrary.FarsiDate.strFarsiDate
            Dim FTimeInsert_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()
            ' FieldsArray and ValuesArray are paired by position. For example, element 4 of each
            ' is IncreasePercent and IncreasePercent_. Adding or reordering a column means
            ' changing both arrays at the same index.
            Dim FieldsArray() As Object = New Object() _
            {GN_Company_ID _
            , SL_BeforeInvoiceH_ID _
            , SL_InvoiceIncreaseType_ID _
            , SL_Fix_PercentOrPrice_ID _
            , IncreasePercent _
            , IncreaseTot _
            , RowDesc _
            , InsertedBy _
            , FDateInsert _
            , FTimeInsert _
            , UniqueIdentifierValue _
            }

            Dim ValuesArray() As Object = New Object() _
            {GN_Company_ID_ _
            , SL_BeforeInvoiceH_ID_ _
            , SL_InvoiceIncreaseType_ID_ _
            , SL_Fix_PercentOrPrice_ID_ _
            , IncreasePercent_ _
            , IncreaseTot_ _
            , RowDesc_ _
            , InsertedBy_ _
            , FDateInsert_ _
            , FTimeInsert_ _
            , UniqueIdentifierValue_ _
            }
            Adapt_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Insert_Command(TableName_, FieldsArray, ValuesArray)

            Adapt_.Connection = Connection_
            Adapt_.Transaction = Transaction_
            ' Timeout of 300 seconds for the write inside the caller's transaction.
            Adapt_.CommandTimeout = 300

            Adapt_.ExecuteNonQuery()

            ' The header row is summarised only after the increase row exists. If
            ' Update_SummurizeInHeader returns False, Insert_ returns False, but the insert has
            ' already run inside Transaction_. Committing or rolling back is left to the caller.
            Dim SLBID As New SL_BeforeInvoiceD(Transaction_, Connection_)
            If Not SLBID.Update_SummurizeInHeader(SL_BeforeInvoiceH_ID_) Then
                Exit Function
            End If

            Insert_ = True
        Catch SQL_Exp As SqlException
            With PublicVariables.Err_
                .ErrDesc = SQL_Exp.Message
                .ErrNumber = Err.Number.ToString & "/" & SQL_Exp.ErrorCode
                .ErrRutine = ClassFullName_ & "Insert_"
            End With
        Catch exc As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number.ToString
                .ErrRutine = ClassFullName_ & "Insert_"
            End With
        Finally
            ' Disposes the command returned by Build_Insert_Command, because Adapt_ was reassigned
            ' at the build step.
            Adapt_.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Deletes one increase row by RowID and then summarises its header again. It returns False,
    ''' with Err_ filled on exceptions, if the header id cannot be found or the header update fails.
    ''' </summary>
    Function Delete_(ByVal RowID_ As Long _
    ) As Boolean
        Delete_ = False
        Dim Adapt_ As New SqlClient.SqlCommand
        Try

            Dim FieldsArray() As Object = New Object() _
            {RowID _
            }

            Dim ValuesArray() As Object = New Object() _
            {RowID_ _
            }
            Adapt_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Delete_Command(TableName_, FieldsArray, ValuesArray)

            Adapt_.Connection = Connection_
            Adapt_.Transaction = Transaction_
            Adapt_.CommandTimeout = 300

            ' The parent header id must be read before ExecuteNonQuery. Once the row is deleted,
            ' this lookup would return -1 and the header could no longer be found.
            Dim SL_BeforeInvoiceH_ID_ As Long = Get_SL_BeforeInvoiceH_ID(RowID_)
            ' A RowID with no row, or a failed lookup, gives -1. Delete_ then returns False
            ' without running the delete.
            If SL_BeforeInvoiceH_ID_ = -1 Then Exit Function

            Adapt_.ExecuteNonQuery()

            Dim SLBID As New SL_BeforeInvoiceD(Transaction_, Connection_)
            If Not SLBID.Update_SummurizeInHeader(SL_BeforeInvoiceH_ID_) Then
                Exit Function
            End If

            Delete_ = True
        Catch SQL_Exp As SqlException
            With PublicVariables.Err_
                .ErrDesc = SQL_Exp.Message
                .ErrNumber = Err.Number.ToString & "/" & SQL_Exp.ErrorCode
                .ErrRutine = ClassFullName_ & "Delete_"
            End With
        Catch exc As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number.ToString
                .ErrRutine = ClassFullName_ & "Delete_"
            End With
        Finally
            Adapt_.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Reads one row on its own connection from PublicVariables.CnString, outside any transaction.
    ''' It logs to Err_ and then rethrows, unlike Insert_ and Delete_. A missing RowID returns an
    ''' empty table, not Nothing.
    ''' </summary>
    Function Select_By_RowID(ByVal RowID_ As Long _
    ) As DataTable
        Dim Ds_ As New DataSet
        Dim Da_ As New SqlClient.SqlDataAdapter
        Dim Cn_ As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Cm_ As New SqlClient.SqlCommand
        Try
            Cn_.Open()
            ' The filter is bound as @RowID, so the id is never concatenated into the SQL text.
            Cm_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
            Cm_.Connection = Cn_
            Cm_.CommandTimeout = 2000
            Cm_.Parameters.AddWithValue("@RowID", RowID_)

            Da_.SelectCommand = Cm_
            Da_.Fill(Ds_)
        Catch SQL_Exp As SqlException
            With PublicVariables.Err_
                .ErrDesc = SQL_Exp.Message
                .ErrNumber = Err.Number.ToString & "/" & SQL_Exp.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
            Throw
        Catch exc As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number.ToString
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
            Throw
        Finally
            Cm_.Dispose()
            Da_.Dispose()
            If Cn_.State = ConnectionState.Open Then
                Cn_.Close()
            End If
        End Try
        ' Tables(0) is the single result set filled above.
        Return Ds_.Tables(0)
    End Function
    ''' <summary>
    ''' Returns the increase rows of one header, with the display names of their increase type and
    ''' fix-percent-or-price lookups added as columns ending in _N.
    ''' </summary>
    Function Select_All(ByVal SL_BeforeInvoiceH_ID_ As Long _
    , ByVal Where_ As String _
    ) As DataTable
        Dim Ds_ As New DataSet
        Dim Da_ As New SqlClient.SqlDataAdapter
        Dim Cn_ As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Cm_ As New SqlClient.SqlCommand
        Try
            Dim SelectTop_ As String = ""
            Dim MainSelect_ As String = ""

            MainSelect_ = ""
            MainSelect_ += "SELECT A.*" & ControlChars.CrLf
            MainSelect_ += ",IIT.RowName AS SL_InvoiceIncreaseType_ID_N" & ControlChars.CrLf
            MainSelect_ += ",FPOP.RowName AS SL_Fix_PercentOrPrice_ID_N" & ControlChars.CrLf
            MainSelect_ += "FROM SL_BeforeInvoiceIncrease A " & ControlChars.CrLf
            ' The INNER JOINs drop any increase row whose type id or percent-or-price id has no
            ' matching lookup row.
            MainSelect_ += "INNER JOIN SL_InvoiceIncreaseType IIT ON A.SL_InvoiceIncreaseType_ID = IIT.RowID" & ControlChars.CrLf
            MainSelect_ += "INNER JOIN SL_Fix_PercentOrPrice FPOP ON A.SL_Fix_PercentOrPrice_ID = FPOP.RowID" & ControlChars.CrLf
            MainSelect_ += "WHERE (A.SL_BeforeInvoiceH_ID = @SL_BeforeInvoiceH_ID)" & ControlChars.CrLf
            MainSelect_ += "" & ControlChars.CrLf

            Dim SQL_ As String = ""

            ' READ UNCOMMITTED lets this separate connection read rows without waiting on locks
            ' held by other transactions, including rows not yet committed.
            SQL_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & ControlChars.CrLf
            ' SelectTop_ is always empty here, so this line adds only a line break.
            SQL_ += SelectTop_ & ControlChars.CrLf
            SQL_ += "SELECT * FROM " & ControlChars.CrLf
            ' The base query is wrapped as subquery Q, so Where_ can filter on the added _N
            ' columns as well as on the table's own columns.
            SQL_ += "(" & MainSelect_ & ")Q" & ControlChars.CrLf
            SQL_ += "WHERE (1=1) " & ControlChars.CrLf
            ' Where_ is appended as raw text after WHERE (1=1). It must be empty or begin with
            ' AND, as in "AND IncreasePercent > 0". Its text is not parameterised.
            SQL_ += Where_ & ControlChars.CrLf
            SQL_ += "" & ControlChars.CrLf


            Cn_.Open()
            Cm_.Connection = Cn_
            Cm_.CommandTimeout = 2000
            Cm_.CommandType = CommandType.Text
            Cm_.CommandText = SQL_
            ' The header id is the only bound parameter. The outer Where_ text carries no
            ' parameters of its own.
            Cm_.Parameters.AddWithValue("@SL_BeforeInvoiceH_ID", SL_BeforeInvoiceH_ID_)

            Da_.SelectCommand = Cm_
            Da_.Fill(Ds_)
        Catch SQL_Exp As SqlException
            With PublicVariables.Err_
                .ErrDesc = SQL_Exp.Message
                .ErrNumber = Err.Number.ToString & "/" & SQL_Exp.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_All"
            End With
            Throw
        Catch exc As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number.ToString
                .ErrRutine = ClassFullName_ & "Select_All"
            End With
            Throw
        Finally
            Cm_.Dispose()
            Da_.Dispose()
            If Cn_.State = ConnectionState.Open Then
                Cn_.Close()
            End If
        End Try
        Return Ds_.Tables(0)
    End Function
    ''' <summary>
    ''' Returns the SL_BeforeInvoiceH_ID of one increase row, or -1 when the row is missing or the
    ''' query fails. In both cases Delete_ stops before deleting.
    ''' </summary>
    Function Get_SL_BeforeInvoiceH_ID(ByVal RowID_ As Long _
    ) As Long
        Get_SL_BeforeInvoiceH_ID = -1
        Dim Cn_ As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Cm_ As New SqlClient.SqlCommand
        Try

            Dim SQL_ As String = ""
            ' The read runs on a new connection, not under Transaction_. READ UNCOMMITTED lets it
            ' see, without blocking, a row that the open transaction has written but not
            ' committed.
            SQL_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & ControlChars.CrLf
            SQL_ += "SELECT SL_BeforeInvoiceH_ID " & ControlChars.CrLf
            SQL_ += "FROM SL_BeforeInvoiceIncrease A" & ControlChars.CrLf
            SQL_ += "WHERE (A.RowID = @RowID)" & ControlChars.CrLf
            SQL_ += "" & ControlChars.CrLf


            Cn_.Open()
            Cm_.Connection = Cn_
            Cm_.CommandTimeout = 2000
            Cm_.CommandType = CommandType.Text
            Cm_.CommandText = SQL_
            Cm_.Parameters.AddWithValue("@RowID", RowID_)

            ' ExecuteScalar gives Nothing when no row matches. The -1 fallback passed to
            ' GetNumericValue keeps the -1 "not found" result in that case.
            Get_SL_BeforeInvoiceH_ID = Convert.ToInt64(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(Cm_.ExecuteScalar(), -1))

        Catch SQL_Exp As SqlException
            With PublicVariables.Err_
                .ErrDesc = SQL_Exp.Message
                .ErrNumber = Err.Number.ToString & "/" & SQL_Exp.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_SL_BeforeInvoiceH_ID"
            End With
        Catch exc As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number.ToString
                .ErrRutine = ClassFullName_ & "Get_SL_BeforeInvoiceH_ID"
            End With
        Finally
            ' The command is only released here, not disposed. The connection is closed if it is
            ' still open.
            Cm_ = Nothing
            If Cn_.State = ConnectionState.Open Then
                Cn_.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Totals IncreaseTot over all increase rows of one header. For rows of 100 and 250 it returns
    ''' 350. A header with no rows returns 0 because of ISNULL. The result stays at -1 only when an
    ''' exception occurs, which is logged to Err_ and not rethrown.
    ''' </summary>
    Function Get_Sum_IncreaseTot(ByVal SL_BeforeInvoiceH_ID_ As Long _
    ) As Decimal
        Get_Sum_IncreaseTot = -1
        Dim Cn_ As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Cm_ As New SqlClient.SqlCommand
        Try

            Dim SQL_ As String = ""
            SQL_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & ControlChars.CrLf
            SQL_ += "SELECT ISNULL(SUM(A.IncreaseTot),0) " & ControlChars.CrLf
            SQL_ += "FROM SL_BeforeInvoiceIncrease A" & ControlChars.CrLf
            SQL_ += "WHERE (A.SL_BeforeInvoiceH_ID = @SL_BeforeInvoiceH_ID)" & ControlChars.CrLf
            SQL_ += "" & ControlChars.CrLf


            ' No CommandTimeout is set, so this query uses the SqlCommand default rather than the
            ' 2000 seconds used by the other reads.
            Cn_.Open()
            Cm_.Connection = Cn_
            Cm_.CommandType = CommandType.Text
            Cm_.CommandText = SQL_
            Cm_.Parameters.AddWithValue("@SL_BeforeInvoiceH_ID", SL_BeforeInvoiceH_ID_)

            ' The fallback here is 0, not -1, so a null scalar reads as an empty total rather than
            ' as an error.
            Get_Sum_IncreaseTot = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(Cm_.ExecuteScalar, 0)

        Catch SQL_Exp As SqlException
            With PublicVariables.Err_
                .ErrDesc = SQL_Exp.Message
                .ErrNumber = Err.Number.ToString & "/" & SQL_Exp.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_Sum_IncreaseTot"
            End With
        Catch exc As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number.ToString
                .ErrRutine = ClassFullName_ & "Get_Sum_IncreaseTot"
            End With
        Finally
            Cm_ = Nothing
            If Cn_.State = ConnectionState.Open Then
                Cn_.Close()
            End If
        End Try
    End Function
End Class
End Namespace
