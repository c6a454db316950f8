Imports System.Data.SqlClient
Imports WelmeviaLibrary
Imports WelmeviaLibrary.WelmeviaValidation
Imports ERP_Common
Imports WelmeviaLibrary.WelmeviaSQL
Imports ERP_DatabaseLayer.GeneralDatabase
Namespace Treasury
 ''' <summary>
 ''' Data access for TR_ChequePrintControls rows, each tied to one company and one cheque print
 ''' pattern. Insert_ runs on the caller's Connection and Transaction, while the read methods open
 ''' and close their own connection from PublicVariables.CnString.
 ''' </summary>
 Public Class TR_ChequePrintControls
   ''' <summary>
   ''' Prefix for ErrRutine; each method appends its own name, so PublicVariables.Err_ records, for
   ''' example, "ERP_DatabaseLayer.Treasury.TR_ChequePrintControls.Insert_".
   ''' </summary>
   Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Treasury.TR_ChequePrintControls."
    ''' <summary>
    ''' Column-name constants used to build the commands; callers can also use them to read columns
    ''' from the returned DataTables.
    ''' </summary>
    Public Const TableName_ As String = "TR_ChequePrintControls"
    Public Const RowID As String = "RowID"
    Public Const GN_Company_ID As String = "GN_Company_ID"
    Public Const TR_ChequePrintPattern_ID As String = "TR_ChequePrintPattern_ID"
    Public Const RowName As String = "RowName"
    Public Const Caption As String = "Caption"
    Public Const RowDesc As String = "RowDesc"
    Public Const UniqueIdentifierValue As String = "UniqueIdentifierValue"
    ''' <summary>
    ''' Used only by Insert_; the Select methods and IsUnique_RowName declare a local Connection_
    ''' that hides this field.
    ''' </summary>
    Dim Transaction_ As SqlTransaction
    Dim Connection_ As SqlConnection
    ''' <summary>
    ''' Set this to the transaction open on Connection, if there is one, because SqlClient rejects a
    ''' command whose transaction does not match its connection's pending transaction.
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
    ''' Use this overload before calling Insert_, so the insert joins the caller's unit of work and
    ''' commits or rolls back with it.
    ''' </summary>
    Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub
    ''' <summary>
    ''' Leaves Connection and Transaction as Nothing. That suits the read methods, but Insert_ fails
    ''' and returns False unless Connection is set first.
    ''' </summary>
    Public Sub New()
    End Sub
    ''' <summary>
    ''' Inserts one row for the current company. Returns True only if ExecuteNonQuery raised
    ''' nothing; on any error it returns False and leaves the details in PublicVariables.Err_
    ''' instead of throwing, so callers must check the result.
    ''' </summary>
    Public Function Insert_(ByVal RowName_ As String, _
                    ByVal TR_ChequePrintPattern_ID_ As Int64, _
                    ByVal Caption_ As String, _
                    ByVal RowDesc_ As String, _
                    ByVal UniqueIdentifierValue_ As String _
                    ) As Boolean
        Dim Ret_ As Boolean = False
        Dim Command_ As New SqlClient.SqlCommand
        Try
            ' The company comes from the global current company, not from a parameter. CInt throws
            ' OverflowException for a RowID outside Int32 range, and the general Catch turns that
            ' into False.
            Dim GN_Company_ID_ As Integer = CInt(PublicVariables.CurrentCompanyInfo_.RowID)
            ' Columns_ and Values_ are paired by position: column i gets value i, so both arrays
            ' must change together.
            Dim Columns_() As Object = {GN_Company_ID, TR_ChequePrintPattern_ID, RowName, Caption, RowDesc, UniqueIdentifierValue}
            Dim Values_() As Object = {GN_Company_ID_, TR_ChequePrintPattern_ID_, RowName_, Caption_, RowDesc_, UniqueIdentifierValue_}
            Command_ = WelmeviaSQL.SQL_Builder.Build_Insert_Command(TableName_, Columns_, Values_)
            ' Writes get 300 seconds, against 2000 for the reads below.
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
    ''' Returns the row with the given RowID as a one-table result, with no company filter. Errors
    ''' are logged to PublicVariables.Err_ and then rethrown, so the final Return runs only after a
    ''' successful Fill.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Int64) As DataTable
        Dim Ret_ As New DataSet
        Dim Adapter_ As New SqlDataAdapter
        ' This connection is independent of the Connection property and of any transaction open on
        ' it.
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
            ' Closes only when Open succeeded, so a failed Open does not raise a second exception
            ' here.
            If Connection_.State = ConnectionState.Open Then Connection_.Close()
        End Try
        ' Fill with one SELECT yields one table; no match gives an empty table.
        Return Ret_.Tables(0)
    End Function
    ''' <summary>
    ''' Returns the controls of one pattern for the current company, narrowed further by Where_. The
    ''' base query is wrapped as derived table Q and Where_ is appended after "WHERE (1=1)", so it
    ''' must start with AND or OR and refer to columns of Q. For example, "" returns every control
    ''' of the pattern, and "AND RowName = 'Amount'" keeps one.
    ''' </summary>
    Public Function Select_All(ByVal TR_ChequePrintPattern_ID_ As Int64, ByVal Where_ As String) As DataTable
        Dim Ret_ As New DataSet
        Dim Adapter_ As New SqlDataAdapter
        Dim Connection_ As New SqlConnection(PublicVariables.CnString)
        Dim Command_ As New SqlClient.SqlCommand
        Try
            Dim Selection_ As String
            Selection_ = ""
            Selection_ &= "SELECT A.*" & vbCrLf
            Selection_ &= "FROM TR_ChequePrintControls A " & vbCrLf
            Selection_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            Selection_ &= "AND (A.TR_ChequePrintPattern_ID = @TR_ChequePrintPattern_ID)" & vbCrLf
            Selection_ &= vbCrLf
            Dim Sql_ As String
            Sql_ = ""
            ' READ UNCOMMITTED lets the query see rows not yet committed by other transactions and
            ' avoids waiting on their locks.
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
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@TR_ChequePrintPattern_ID", TR_ChequePrintPattern_ID_)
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
        Return Ret_.Tables(0)
    End Function
    ''' <summary>
    ''' Returns True when no other row of the same company and pattern has this name. RowID_ is
    ''' excluded from the check, so pass the edited row's RowID when renaming, or a value matching
    ''' no row for a new name.
    ''' </summary>
    Public Function IsUnique_RowName(ByVal RowName_ As String, ByVal TR_ChequePrintPattern_ID_ As Int64, ByVal RowID_ As Int64) As Boolean
        Dim Ret_ As Boolean = False
        Dim Connection_ As New SqlConnection(PublicVariables.CnString)
        Dim Command_ As New SqlClient.SqlCommand
        Try
            Dim Sql_ As String
            Sql_ = ""
            Sql_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Sql_ &= "SELECT COUNT(*) " & vbCrLf
            Sql_ &= "FROM TR_ChequePrintControls A" & vbCrLf
            Sql_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            Sql_ &= "AND (A.TR_ChequePrintPattern_ID = @TR_ChequePrintPattern_ID)" & vbCrLf
            ' The name is matched as given and also in the forms GetFarsi and GetArabic return for
            ' the same input, so a stored name equal to any of the three values counts as taken.
            Sql_ &= "AND ((A.RowName = @RowName)" & vbCrLf
            Sql_ &= "OR (A.RowName = @RowName_Farsi)" & vbCrLf
            Sql_ &= "OR (A.RowName = @RowName_Arabic))" & vbCrLf
            Sql_ &= "AND (A.RowID <> @RowID)" & vbCrLf
            Sql_ &= vbCrLf
            Connection_.Open()
            Command_.CommandTimeout = 2000
            Command_.Connection = Connection_
            Command_.CommandType = CommandType.Text
            Command_.CommandText = Sql_
            With Command_
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@TR_ChequePrintPattern_ID", TR_ChequePrintPattern_ID_)
                .Parameters.AddWithValue("@RowName", RowName_)
                .Parameters.AddWithValue("@RowName_Farsi", WelmeviaValidation.Validating.GetFarsi(RowName_))
                .Parameters.AddWithValue("@RowName_Arabic", WelmeviaValidation.Validating.GetArabic(RowName_))
                .Parameters.AddWithValue("@RowID", RowID_)
            End With
            ' ExecuteScalar returns the COUNT, which passes through GetNumericValue with 0 as its
            ' second argument; only a count of zero means the name is unique.
            If CLng(WelmeviaValidation.Validating.GetNumericValue(Command_.ExecuteScalar, 0)) = 0 Then
                Ret_ = True
            Else
                Ret_ = False
            End If
        Catch ex As SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "IsUnique_RowName"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "IsUnique_RowName"
        Finally
            Command_ = Nothing
            If Connection_.State = ConnectionState.Open Then Connection_.Close()
        End Try
        Return Ret_
    End Function
End Class
End Namespace
