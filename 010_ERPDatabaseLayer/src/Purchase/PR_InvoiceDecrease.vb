Imports WelmeviaLibrary.WelmeviaSQL
Imports System.Data.SqlClient
Imports ERP_Common
Imports WelmeviaLibrary.WelmeviaValidation
Imports ERP_DatabaseLayer.BasicInfo
Imports WelmeviaLibrary.Common
Imports WelmeviaLibrary

Namespace Purchase
''' <summary>
''' Data access for PR_InvoiceDecrease rows, each tied to one invoice header by PR_InvoiceH_ID.
''' Insert_ and Delete_ run on the caller's connection and transaction, and after each change they
''' call PR_InvoiceD.Update_SummurizeInHeader for the affected header. The select and lookup methods
''' open their own connection from PublicVariables.CnString and read uncommitted data. Write methods
''' report failure by returning False or a sentinel, and record details in PublicVariables.Err_.
''' </summary>
Public Class PR_InvoiceDecrease

	''' <summary>
	''' Prefix for PublicVariables.Err_.ErrRutine, so a logged error names this class and the
	''' method, e.g. "ERP_DatabaseLayer.Purchase.PR_InvoiceDecrease.Delete_".
	''' </summary>
	Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Purchase.PR_InvoiceDecrease."

#Region "Write Methods"

#Region "Table Info"

	'The name of table 
	Public Const TableName_ As String = "PR_InvoiceDecrease"

	'Table's Fields
	Public Const RowID As String = "RowID"
	''' <summary>
	''' Insert_ fills this column from the current company, not from an argument.
	''' </summary>
	Public Const GN_Company_ID As String = "GN_Company_ID"
	Public Const PR_InvoiceH_ID As String = "PR_InvoiceH_ID"
	Public Const PR_InvoiceDecreaseType_ID As String = "PR_InvoiceDecreaseType_ID"
	Public Const PR_Fix_PercentOrPrice_ID As String = "PR_Fix_PercentOrPrice_ID"
	Public Const DecreasePercent As String = "DecreasePercent"
	Public Const DecreaseTot As String = "DecreaseTot"
	Public Const RowDesc As String = "RowDesc"
	Public Const InsertedBy As String = "InsertedBy"
	Public Const UpdatedBy As String = "UpdatedBy"
	Public Const FDateInsert As String = "FDateInsert"
	Public Const FDateUpdate As String = "FDateUpdate"
	Public Const FTimeInsert As String = "FTimeInsert"
	Public Const FTimeUpdate As String = "FTimeUpdate"
	''' <summary>
	''' The server date-time, update and version columns are never written by Insert_; any values
	''' come from the database side.
	''' </summary>
	Public Const InsertServerDateTime As String = "InsertServerDateTime"
	Public Const UpdateServerDateTime As String = "UpdateServerDateTime"
	Public Const RowUpdateVersion As String = "RowUpdateVersion"
	Public Const UniqueIdentifierValue As String = "UniqueIdentifierValue"

#End Region

	''' <summary>
	''' Shared by Insert_, Delete_ and the PR_InvoiceD object they create, so the row change and the
	''' header update commit or roll back together.
	''' </summary>
	Private Transaction_ As SqlTransaction

	Public Property Transaction() As SqlTransaction
		Get
			Return Transaction_
		End Get
		Set(ByVal Value As SqlTransaction)
			Transaction_ = Value
		End Set
	End Property


	Private Connection_ As SqlConnection

	Public Property Connection() As SqlConnection
		Get
			Return Connection_
		End Get
		Set(ByVal Value As SqlConnection)
			Connection_ = Value
		End Set
	End Property


    ''' <summary>
    ''' Use this constructor before Insert_ or Delete_. Both write methods assign these two fields
    ''' to their commands.
    ''' </summary>
    Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
        MyBase.New()
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub

    ''' <summary>
    ''' Leaves Connection and Transaction as Nothing. This suits the select and lookup methods,
    ''' which open their own connection, but a write then fails in the generic catch and returns
    ''' False unless the properties are set first.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub


    ''' <summary>
    ''' Returns True only when the insert and the header update both succeed. Otherwise it returns
    ''' False with the cause in PublicVariables.Err_; nothing is thrown to the caller.
    ''' </summary>
    Public Function Insert_(ByVal PR_InvoiceH_ID_ As Int64,
ByVal PR_InvoiceDecreaseType_ID_ As Int64,
ByVal PR_Fix_PercentOrPrice_ID_ As Int32,
ByVal DecreasePercent_ As Decimal,
ByVal DecreaseTot_ As Decimal,
ByVal RowDesc_ As String,
    ByVal UniqueIdentifierValue_ As String) As Boolean

        Insert_ = False

        Dim comm As New SqlCommand

        Try

            ' Company, user, Farsi date string and formatted time are taken from shared state at
            ' call time, so the audit columns reflect whoever is logged in when the call runs.
            Dim CurrentCompanyInfo_RowID As Integer = ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID
            Dim CurrentUserInfo_RowID As Integer = ERP_Common.PublicVariables.CurrentUserInfo_.RowID
            Dim CurrentStrFarsiDate As String = FarsiDate.strFarsiDate
            Dim CurrenMytStrTime As String = Common.MyFormatTime()

            ' Names and values pair by position: 11 columns and 11 values. Adding a column means
            ' inserting its value at the same index in FieldValues.
            Dim ColumnNames As Object = New Object() {GN_Company_ID, PR_InvoiceH_ID, PR_InvoiceDecreaseType_ID, PR_Fix_PercentOrPrice_ID, DecreasePercent, DecreaseTot, RowDesc, InsertedBy, FDateInsert, FTimeInsert, UniqueIdentifierValue}

			Dim FieldValues As Object = New Object() {CurrentCompanyInfo_RowID,
			 PR_InvoiceH_ID_,
			 PR_InvoiceDecreaseType_ID_,
			 PR_Fix_PercentOrPrice_ID_,
			 DecreasePercent_,
			 DecreaseTot_,
			 RowDesc_,
			 CurrentUserInfo_RowID,
			 CurrentStrFarsiDate,
			 CurrenMytStrTime,
             UniqueIdentifierValue_}

            comm = SQL_Builder.Build_Insert_Command(TableName_, ColumnNames, FieldValues)

            comm.Connection = Connection_
            comm.Transaction = Transaction_
            comm.CommandTimeout = 300
            ' The row is written before the header update below. If that update returns False, the
            ' insert has already run inside the transaction, and only the caller's rollback undoes
            ' it.
            comm.ExecuteNonQuery()
            ' Reuses this object's transaction and connection so the header update sees the
            ' uncommitted insert.
            Dim PR_InvoiceD_ As New PR_InvoiceD(Transaction_, Connection_)
            If PR_InvoiceD_.Update_SummurizeInHeader(PR_InvoiceH_ID_) = False Then
                Exit Function
            End If
            Insert_ = True
        Catch e As SqlException
            PublicVariables.Err_.ErrDesc = e.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & e.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Insert_"
        Catch e As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Insert_"
        Finally
            comm.Dispose()
        End Try

    End Function


    ''' <summary>
    ''' Deletes one row by RowID and then updates its header. Returns False on lookup failure, error
    ''' or a failed header update.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Int64) As Boolean

        Delete_ = False

        Dim comm As New SqlCommand

        Try


            Dim ConditionFields As Object = New Object() {RowID}
            Dim ConditionValues As Object = New Object() {RowID_}

            comm = SQL_Builder.Build_Delete_Command(TableName_, ConditionFields, ConditionValues)

            comm.Connection = Connection_
            comm.Transaction = Transaction_
            comm.CommandTimeout = 300
            ' The header ID must be read before the delete, because afterwards the row no longer
            ' exists. This lookup uses its own connection with READ UNCOMMITTED, so it can still
            ' see a row inserted earlier in the caller's open transaction.
            Dim PR_InvoiceH_ID_ As Int64 = Get_PR_InvoiceH_ID(RowID_)
            ' A value of -1 means no row was found or the lookup failed. The function then returns
            ' False without running the delete.
            If PR_InvoiceH_ID_ = -1 Then Exit Function
            comm.ExecuteNonQuery()
            Dim PR_InvoiceD_ As New PR_InvoiceD(Transaction_, Connection_)
            If PR_InvoiceD_.Update_SummurizeInHeader(PR_InvoiceH_ID_) = False Then
                Exit Function
            End If
            Delete_ = True
        Catch e As SqlException
            PublicVariables.Err_.ErrDesc = e.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & e.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Delete_"
        Catch e As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Delete_"
        Finally
            comm.Dispose()
        End Try

    End Function


    ''' <summary>
    ''' Returns every column of the matching row, or an empty table when RowID matches nothing.
    ''' Unlike the write methods, errors are recorded in PublicVariables.Err_ and then rethrown.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Int64) As DataTable

        Dim Ds As New DataSet 'Creating dataset for returning data 
        Dim Da As New SqlDataAdapter
        Dim Myconn As New SqlConnection(ERP_Common.PublicVariables.CnString) 
        Dim Mycomm As New SqlCommand

        Try
            Myconn.open()
            ' The condition uses the @RowID parameter, which is added two lines below.
            Mycomm = SQL_Builder.Build_SelectAll_Command(TableName_, RowID & " = @RowID")
            Mycomm.Connection = Myconn
            Mycomm.CommandTimeout = 2000
            Mycomm.Parameters.AddWithValue("@RowID", RowID_)
            Da.SelectCommand = Mycomm
            Da.Fill(Ds)
        Catch e As SqlException
            PublicVariables.Err_.ErrDesc = e.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & e.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
            Throw
        Catch e As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number 
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
            Throw
        Finally
            Mycomm.Dispose()
            Da.Dispose()
            If Myconn.State = ConnectionState.Open Then Myconn.Close()
        End Try

        Return DS.Tables(0)

    End Function


    ''' <summary>
    ''' Returns the decrease rows of one header, with the names of the decrease type and the fix
    ''' percent-or-price kind joined in as the _N columns.
    ''' </summary>
    Public Function Select_All(ByVal PR_InvoiceH_ID_ As Int64, ByVal Where_ As String) As DataTable

        Dim Ds As New DataSet 'Creating dataset for returning data 
        Dim Da As New SqlDataAdapter
        Dim Myconn As New SqlConnection(ERP_Common.PublicVariables.CnString) 
        Dim Mycomm As New SqlCommand

        Try


            ' Empty, so it adds only a blank line ahead of the outer SELECT.
            Dim InBrackets As String = ""
            Dim SelectCommand As String = ""

            SelectCommand &= "SELECT A.*" & vbCrLf
            SelectCommand &= ",IDT.RowName AS PR_InvoiceDecreaseType_ID_N" & vbCrLf
            SelectCommand &= ",FPOP.RowName AS PR_Fix_PercentOrPrice_ID_N" & vbCrLf
            SelectCommand &= "FROM PR_InvoiceDecrease A " & vbCrLf
            ' INNER JOINs mean a row whose type ID or fix ID has no match in its lookup table is
            ' left out of the result.
            SelectCommand &= "INNER JOIN PR_InvoiceDecreaseType IDT ON A.PR_InvoiceDecreaseType_ID = IDT.RowID" & vbCrLf
            SelectCommand &= "INNER JOIN PR_Fix_PercentOrPrice FPOP ON A.PR_Fix_PercentOrPrice_ID = FPOP.RowID" & vbCrLf
            SelectCommand &= "WHERE (A.PR_InvoiceH_ID = @PR_InvoiceH_ID)" & vbCrLf
            SelectCommand &= "" & vbCrLf


            Dim CompleteSelectCommand_ As String = ""
            CompleteSelectCommand_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf

            CompleteSelectCommand_ &= InBrackets & vbCrLf
            CompleteSelectCommand_ &= "SELECT * FROM " & vbCrLf
            ' Wrapping the query as derived table Q lets Where_ filter on the alias columns too.
            ' Because it follows WHERE (1=1), Where_ must start with AND, e.g. "AND
            ' PR_InvoiceDecreaseType_ID_N = 'x'"; an empty Where_ returns all rows of the header.
            CompleteSelectCommand_ &= "(" & SelectCommand & ")Q" & vbCrLf
            CompleteSelectCommand_ &= "WHERE (1=1) " & vbCrLf
            CompleteSelectCommand_ &= Where_ & vbCrLf
            CompleteSelectCommand_ &= "" & vbCrLf

         
            Myconn.open()
            Mycomm.Connection = Myconn

            Mycomm.CommandTimeout = 2000
            Mycomm.CommandType = CommandType.Text
            Mycomm.CommandText = CompleteSelectCommand_
            ' Only the header ID is parameterised. Where_ becomes part of the command text as it
            ' is.
            Mycomm.Parameters.AddWithValue("@PR_InvoiceH_ID", PR_InvoiceH_ID_)

            Da.SelectCommand = Mycomm
            Da.Fill(Ds)
        Catch e As SqlException
            PublicVariables.Err_.ErrDesc = e.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & e.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_All"
            Throw
        Catch e As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_All"
            Throw
        Finally
            Mycomm.Dispose()
            Da.Dispose()
            If Myconn.State = ConnectionState.Open Then Myconn.Close()
        End Try

        Return Ds.Tables(0)

    End Function


    ''' <summary>
    ''' Looks up the header that owns a row. Returns -1 when the row is missing or an error occurs;
    ''' errors are recorded and not rethrown.
    ''' </summary>
    Public Function Get_PR_InvoiceH_ID(ByVal RowID_ As Int64) As Int64

        Get_PR_InvoiceH_ID = -1

        Dim Myconn As New SqlConnection(ERP_Common.PublicVariables.CnString) 
        Dim Mycomm As New SqlCommand

        Try

            Dim SelectCommand As String = ""
            SelectCommand &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf

            SelectCommand &= "SELECT PR_InvoiceH_ID " & vbCrLf
            SelectCommand &= "FROM PR_InvoiceDecrease A" & vbCrLf
            SelectCommand &= "WHERE (A.RowID = @RowID)" & vbCrLf
            SelectCommand &= "" & vbCrLf

         
            Myconn.open()
            Mycomm.Connection = Myconn

            Mycomm.CommandTimeout = 2000
            Mycomm.CommandType = CommandType.Text
            Mycomm.CommandText = SelectCommand
            Mycomm.Parameters.AddWithValue("@RowID", RowID_)

            ' The second argument, -1, is the fallback handed to Validating.GetNumericValue for
            ' the scalar result. A missing row makes ExecuteScalar return Nothing.
            Get_PR_InvoiceH_ID = Convert.ToInt64(Validating.GetNumericValue(Mycomm.ExecuteScalar, -1))

        Catch e As SqlException
            PublicVariables.Err_.ErrDesc = e.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & e.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_PR_InvoiceH_ID"
        Catch e As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_PR_InvoiceH_ID"
        Finally
            Mycomm = Nothing
            If Myconn.State = ConnectionState.Open Then Myconn.Close()
        End Try

    End Function


    ''' <summary>
    ''' Total of DecreaseTot for one header. The result is 0 when the header has no rows and -1 only
    ''' when the query fails. For example, rows of 150.00 and 50.00 give 200.00.
    ''' </summary>
    Public Function Get_Sum_DecreaseTot(ByVal PR_InvoiceH_ID_ As Int64) As Decimal

        Get_Sum_DecreaseTot = -1

        Dim Myconn As New SqlConnection(ERP_Common.PublicVariables.CnString) 
        Dim Mycomm As New SqlCommand

        Try

            Dim SelectCommand As String = ""
            SelectCommand &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf

            ' ISNULL turns the NULL that SUM yields over zero rows into 0. This keeps a header
            ' with no decreases apart from the -1 error value.
            SelectCommand &= "SELECT ISNULL(SUM(A.DecreaseTot),0) " & vbCrLf
            SelectCommand &= "FROM PR_InvoiceDecrease A" & vbCrLf
            SelectCommand &= "WHERE (A.PR_InvoiceH_ID = @PR_InvoiceH_ID)" & vbCrLf
            SelectCommand &= "" & vbCrLf

         
            Myconn.open()
            Mycomm.Connection = Myconn

            ' No CommandTimeout is set here, so the SqlCommand default applies, unlike the
            ' 2000-second timeouts of the other reads.
            Mycomm.CommandType = CommandType.Text
            Mycomm.CommandText = SelectCommand
            Mycomm.Parameters.AddWithValue("@PR_InvoiceH_ID", PR_InvoiceH_ID_)

            Get_Sum_DecreaseTot = Validating.GetNumericValue(Mycomm.ExecuteScalar, 0)

        Catch e As SqlException
            PublicVariables.Err_.ErrDesc = e.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & e.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_Sum_DecreaseTot"
        Catch e As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_Sum_DecreaseTot"
        Finally
            Mycomm = Nothing
            If Myconn.State = ConnectionState.Open Then Myconn.Close()
        End Try

    End Function

#End Region

End Class
End Namespace
