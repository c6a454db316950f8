Imports ERP_Common.PublicVariables

Imports WelmeviaLibrary.FarsiDate
Imports WelmeviaLibrary.WelmeviaSQL.SQL_Builder
Imports WelmeviaLibrary.WelmeviaValidation
Imports WelmeviaLibrary.Common
Namespace Sale
''' <summary>
''' Data access for the SL_InvoiceIncrease table. Insert_ and Delete_ run on the connection and
''' transaction held by the instance, then call SL_InvoiceD.Update_SummurizeInHeader for the
''' affected invoice header. The select and lookup methods each open their own connection from
''' PublicVariables.CnString. Failures are not thrown to the caller: each method fills
''' PublicVariables.Err_ and returns its sentinel (False, Nothing or -1).
''' </summary>
Public Class SL_InvoiceIncrease

#Region " Constructor "
    ''' <summary>
    ''' Joined with a method name to fill ErrRutine, e.g.
    ''' "ERP_DatabaseLayer.Sale.SL_InvoiceIncrease.Insert_".
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Sale.SL_InvoiceIncrease."
#End Region

#Region " Fix Variables "
    ''' <summary>
    ''' Table name handed to the SQL builder helpers; it must match the FROM clauses written by hand
    ''' further down.
    ''' </summary>
    Public Const TableName_ As String = "SL_InvoiceIncrease"

    ''' <summary>
    ''' Column-name constants used as keys in the builder arrays; the trailing notes record each
    ''' column's SQL type and nullability.
    ''' </summary>
    Public Const RowID As String = "RowID" 'int - IDENTITY(1,1) NOT NULL ,
    Public Const GN_Company_ID As String = "GN_Company_ID" 'int - NOT NULL ,
    Public Const SL_InvoiceH_ID As String = "SL_InvoiceH_ID" 'bigint - NOT NULL ,
    Public Const SL_InvoiceIncreaseType_ID As String = "SL_InvoiceIncreaseType_ID" 'bigint - NOT NULL ,
    Public Const SL_Fix_PercentOrPrice_ID As String = "SL_Fix_PercentOrPrice_ID" 'int - NOT NULL ,
    Public Const IncreasePercent As String = "IncreasePercent" 'decimal - NOT NULL ,
    Public Const IncreaseTot As String = "IncreaseTot" 'money - NOT NULL ,
    Public Const RowDesc As String = "RowDesc" 'nvarchar - NULL ,
    Public Const InsertedBy As String = "InsertedBy" 'int - NOT NULL ,
    Public Const UpdatedBy As String = "UpdatedBy" 'int - NULL ,
    Public Const FDateInsert As String = "FDateInsert" 'nvarchar - NOT NULL ,
    Public Const FDateUpdate As String = "FDateUpdate" 'nvarchar - NULL ,
    Public Const FTimeInsert As String = "FTimeInsert" 'nvarchar - NOT NULL ,
    Public Const FTimeUpdate As String = "FTimeUpdate" 'nvarchar - NULL ,
    ''' <summary>
    ''' Insert_ leaves out RowID, UpdatedBy, the update date/time columns, InsertServerDateTime and
    ''' RowUpdateVersion. These rely on the identity, the getdate() default, the timestamp type or
    ''' NULL.
    ''' </summary>
    Public Const InsertServerDateTime As String = "InsertServerDateTime" 'datetime - NOT NULL DEFAULT (getdate()),
    Public Const UpdateServerDateTime As String = "UpdateServerDateTime" 'datetime - NULL ,
    Public Const RowUpdateVersion As String = "RowUpdateVersion" 'timestamp - NOT NULL ,
    Public Const UniqueIdentifierValue As String = "UniqueIdentifierValue" 'char - NULL ,
#End Region

#Region " Hand Written Section "

    ''' <summary>
    ''' Only Insert_ and Delete_ use this pair. Set it through the constructor or the properties
    ''' before calling them. ADO.NET needs the connection open for ExecuteNonQuery, and a non-null
    ''' transaction must belong to that connection.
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

    Public Sub New(ByVal _Transaction As System.Data.SqlClient.SqlTransaction, ByVal _Connection As System.Data.SqlClient.SqlConnection)
        Me.Transaction_ = _Transaction
        Me.Connection_ = _Connection
    End Sub

    ''' <summary>
    ''' Enough for the select and lookup methods, which build their own connections and ignore the
    ''' stored pair.
    ''' </summary>
    Public Sub New()

    End Sub


#Region " Insert "

    ''' <summary>
    ''' The company, the inserting user and the Farsi date/time stamps come from shared state, not
    ''' from parameters. Returns True only when both the insert and the header refresh succeed.
    ''' </summary>
    Public Function Insert_(ByVal SL_InvoiceH_ID_ As Int64, ByVal SL_InvoiceIncreaseType_ID_ As Int64, ByVal SL_Fix_PercentOrPrice_ID_ As Integer, _
    ByVal IncreasePercent_ As Decimal, ByVal IncreaseTot_ As Decimal, ByVal RowDesc_ As String, ByVal UniqueIdentifierValue_ As String) As Boolean

        Dim myCommand As New SqlClient.SqlCommand

        ' Stays False when a Catch runs or when GoTo ErrorExit skips past Return True.
        Insert_ = False

        Try

            Dim CurrentCompanyID_ As Integer = ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID
            Dim CurrentUserID_ As Integer = ERP_Common.PublicVariables.CurrentUserInfo_.RowID
            Dim FDateInsert_ As String = WelmeviaLibrary.FarsiDate.strFarsiDate
            Dim FTimeInsert_ As String = MyFormatTime()

            ' The two arrays are parallel, 11 entries each: the column name at position i receives
            ' the value at position i. A new column has to go into both arrays at the same
            ' position.
            myCommand = Build_Insert_Command(TableName_, _
                            New Object() {GN_Company_ID, SL_InvoiceH_ID, SL_InvoiceIncreaseType_ID, SL_Fix_PercentOrPrice_ID, IncreasePercent, IncreaseTot, RowDesc, InsertedBy, FDateInsert, FTimeInsert, UniqueIdentifierValue}, _
                            New Object() {CurrentCompanyID_, SL_InvoiceH_ID_, SL_InvoiceIncreaseType_ID_, SL_Fix_PercentOrPrice_ID_, IncreasePercent_, IncreaseTot_, RowDesc_, CurrentUserID_, FDateInsert_, FTimeInsert_, UniqueIdentifierValue_})

            myCommand.Connection = Me.Connection_
            myCommand.Transaction = Me.Transaction_
            ' 300 seconds, which is longer than the default command timeout.
            myCommand.CommandTimeout = 300 '5 min
            myCommand.ExecuteNonQuery()

            ' Built on the same transaction and connection, so the header refresh is part of the
            ' same unit of work as the insert.
            Dim InvoiceDetail_ As New SL_InvoiceD(Me.Transaction_, Me.Connection_)

            ' A failed refresh makes the method return False. The row already inserted is not
            ' removed here; undoing it is left to whoever owns Transaction_.
            If InvoiceDetail_.Update_SummurizeInHeader(SL_InvoiceH_ID_) = False Then
                GoTo ErrorExit
            End If

            Return True

        Catch ex As SqlClient.SqlException

            With ERP_Common.PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Insert_"
            End With

        Catch ex As Exception

            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Insert_"
            End With

        Finally
            '<<Free resources
            myCommand.Dispose()
            '>>Free resources
        End Try

' Reaching this label returns the False set at the start. The Finally block still runs when GoTo
' leaves the Try.
ErrorExit:

    End Function

#End Region ' "Insert"
#Region " Delete "

    'Delete a record from table
    Public Function Delete_(ByVal RowID_ As Int64) As Boolean

        Dim myCommand As New SqlClient.SqlCommand

        Delete_ = False

        Try

            ' The delete is keyed on RowID only, so at most one row matches.
            myCommand = Build_Delete_Command(TableName_, New Object() {RowID}, New Object() {RowID_})

            myCommand.Connection = Me.Connection_
            myCommand.Transaction = Me.Transaction_
            myCommand.CommandTimeout = 300 '5 min
            ' The header id has to be read before the delete, because afterwards the row no longer
            ' exists. The lookup uses its own connection under READ UNCOMMITTED, not Transaction_.
            ' A result of -1 means an error or no header id, and the method then exits with False
            ' without deleting.
            Dim SL_InvoiceH_ID_ As Int64 = Get_SL_InvoiceH_ID(RowID_)
            If SL_InvoiceH_ID_ = -1 Then GoTo ErrorExit
            myCommand.ExecuteNonQuery()

            Dim InvoiceDetail_ As New SL_InvoiceD(Me.Transaction_, Me.Connection_)

            ' Refreshes the header the deleted row belonged to. False from the refresh makes
            ' Delete_ return False after the delete has already run.
            If InvoiceDetail_.Update_SummurizeInHeader(SL_InvoiceH_ID_) = False Then
                GoTo ErrorExit
            End If

            Return True

        Catch ex As SqlClient.SqlException

            With ERP_Common.PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Delete_"
            End With

        Catch ex As Exception

            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Delete_"
            End With

        Finally
            '<<Free resources
            myCommand.Dispose()
            '>>Free resources
        End Try

' Shared exit for both GoTo paths; the result is the False set at the start.
ErrorExit:

    End Function

#End Region ' "Delete"

#Region " Select "

    ''' <summary>
    ''' Opens and closes its own connection. Returns the first result table, or Nothing if any
    ''' exception was caught.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Int64) As DataTable

        Select_By_RowID = Nothing

        Dim ds As New DataSet

        Dim myAdapter As New SqlClient.SqlDataAdapter

        Dim myConnection As New SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)

        Dim myCommand As New SqlClient.SqlCommand

        Try

            myConnection.Open()

            ' The filter text uses the parameter name @RowID, which must match the name added
            ' below.
            myCommand = Build_SelectAll_Command(TableName_, "RowID = @RowID")
            myCommand.Connection = myConnection

            ' 2000 seconds, far longer than the 300 used by the write methods.
            myCommand.CommandTimeout = 2000

            '<<On Company_Where
            myCommand.Parameters.AddWithValue("@RowID", RowID_)
            '>>On Company_Where

            myAdapter.SelectCommand = myCommand
            myAdapter.Fill(ds)

            ' A RowID with no match still yields an empty table, not Nothing.
            Return ds.Tables(0)

        Catch ex As SqlClient.SqlException

            With ERP_Common.PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With

        Catch ex As Exception

            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With

        Finally
            myCommand.Dispose()
            myAdapter.Dispose()
            ' Closes only when the connection is open, because Open itself may have thrown.
            If myConnection.State = ConnectionState.Open Then myConnection.Close()
        End Try

    End Function

#End Region

#Region " Select All "

    ''' <summary>
    ''' Lists the increase rows of one invoice header, each with the display names of its type and
    ''' of its percent-or-price choice. Where_ is appended verbatim after WHERE (1=1). It must
    ''' therefore start with AND or OR and may use any column of Q, e.g. "AND IncreaseTot &gt; 0" or
    ''' a filter on SL_InvoiceIncreaseType_ID_N.
    ''' </summary>
    Public Function Select_All(ByVal SL_InvoiceH_ID_ As Int64, ByVal Where_ As String) As DataTable

        Select_All = Nothing

        Dim ds As New DataSet

        Dim myAdapter As New SqlClient.SqlDataAdapter

        Dim myConnection As New SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)

        Dim myCommand As New SqlClient.SqlCommand

        Try

            ' Top_ is empty, so it adds only a blank line to the command.
            Dim Top_ As String = ""
            Dim SelectText_ As String = ""

            SelectText_ &= "SELECT A.*" & vbCrLf
            SelectText_ &= ",IIT.RowName AS SL_InvoiceIncreaseType_ID_N" & vbCrLf
            SelectText_ &= ",FPOP.RowName AS SL_Fix_PercentOrPrice_ID_N" & vbCrLf
            SelectText_ &= "FROM SL_InvoiceIncrease A " & vbCrLf
            ' Both joins are INNER, so a row whose type id or percent/price id has no matching row
            ' is left out of the result.
            SelectText_ &= "INNER JOIN SL_InvoiceIncreaseType IIT ON A.SL_InvoiceIncreaseType_ID = IIT.RowID" & vbCrLf
            SelectText_ &= "INNER JOIN SL_Fix_PercentOrPrice FPOP ON A.SL_Fix_PercentOrPrice_ID = FPOP.RowID" & vbCrLf
            SelectText_ &= "WHERE (A.SL_InvoiceH_ID = @SL_InvoiceH_ID)" & vbCrLf
            SelectText_ &= "" & vbCrLf

            Dim CmdText As String = ""
            ' Applies READ UNCOMMITTED to this connection before the select, so rows not yet
            ' committed by other transactions can appear.
            CmdText &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            CmdText &= Top_ & vbCrLf
            CmdText &= "SELECT * FROM " & vbCrLf
            ' Wrapping the join in the derived table Q lets Where_ filter on the aliased _N
            ' columns, which a plain WHERE on the join could not reference.
            CmdText &= "(" & SelectText_ & ")Q" & vbCrLf
            CmdText &= "WHERE (1=1) " & vbCrLf
            CmdText &= Where_ & vbCrLf
            CmdText &= "" & vbCrLf

            myConnection.Open()

            myCommand.Connection = myConnection
            myCommand.CommandTimeout = 2000
            myCommand.CommandType = CommandType.Text
            myCommand.CommandText = CmdText

            myCommand.Parameters.AddWithValue("@SL_InvoiceH_ID", SL_InvoiceH_ID_)

            myAdapter.SelectCommand = myCommand
            myAdapter.Fill(ds)


            Return ds.Tables(0)

        Catch ex As SqlClient.SqlException

            With ERP_Common.PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_All"
            End With

        Catch ex As Exception

            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_All"
            End With

        Finally
            myCommand.Dispose()
            myAdapter.Dispose()
            If myConnection.State = ConnectionState.Open Then myConnection.Close()
        End Try

    End Function

    ''' <summary>
    ''' Returns the header id of one increase row. The initial -1 is the result when an exception is
    ''' caught, and -1D is the default handed to GetNumericValue. Delete_ treats -1 as failure.
    ''' </summary>
    Public Function Get_SL_InvoiceH_ID(ByVal RowID_ As Int64) As Int64

        Get_SL_InvoiceH_ID = -1

        Dim myConnection As New SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim myCommand As New SqlClient.SqlCommand

        Try

            Dim CmdText As String = ""
            CmdText &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            CmdText &= "SELECT SL_InvoiceH_ID " & vbCrLf
            CmdText &= "FROM SL_InvoiceIncrease A" & vbCrLf
            CmdText &= "WHERE (A.RowID = @RowID)" & vbCrLf
            CmdText &= "" & vbCrLf

            myConnection.Open()

            myCommand.Connection = myConnection
            myCommand.CommandTimeout = 2000
            myCommand.CommandType = CommandType.Text
            myCommand.CommandText = CmdText

            myCommand.Parameters.AddWithValue("@RowID", RowID_)

            ' ExecuteScalar reads the first column of the first row. GetNumericValue's result is
            ' converted to Int64 for the return.
            Return Convert.ToInt64(GetNumericValue(myCommand.ExecuteScalar, -1D))

        Catch ex As SqlClient.SqlException

            With ERP_Common.PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_SL_InvoiceH_ID"
            End With

        Catch ex As Exception

            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Get_SL_InvoiceH_ID"
            End With

        Finally
            ' The command is released by setting it to Nothing instead of calling Dispose; the
            ' connection is closed if open.
            myCommand = Nothing
            If myConnection.State = ConnectionState.Open Then myConnection.Close()
        End Try

    End Function

    ''' <summary>
    ''' Sums IncreaseTot over all rows of one header, e.g. rows of 1500 and 250.5 give 1750.5.
    ''' ISNULL(...,0) makes a header with no rows return 0, so -1 points to a caught exception.
    ''' </summary>
    Public Function Get_Sum_IncreaseTot(ByVal SL_InvoiceH_ID_ As Int64) As Decimal

        Get_Sum_IncreaseTot = -1

        Dim myConnection As New SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim myCommand As New SqlClient.SqlCommand

        Try

            Dim CmdText As String = ""
            CmdText &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            CmdText &= "SELECT ISNULL(SUM(A.IncreaseTot),0) " & vbCrLf
            CmdText &= "FROM SL_InvoiceIncrease A" & vbCrLf
            CmdText &= "WHERE (A.SL_InvoiceH_ID = @SL_InvoiceH_ID)" & vbCrLf
            CmdText &= "" & vbCrLf

            myConnection.Open()

            ' No CommandTimeout is set here, so the ADO.NET default applies, unlike the other
            ' queries in this class.
            myCommand.Connection = myConnection
            myCommand.CommandType = CommandType.Text
            myCommand.CommandText = CmdText

            myCommand.Parameters.AddWithValue("@SL_InvoiceH_ID", SL_InvoiceH_ID_)

            Return GetNumericValue(myCommand.ExecuteScalar, 0D)

        Catch ex As SqlClient.SqlException

            With ERP_Common.PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_Sum_IncreaseTot"
            End With

        Catch ex As Exception

            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Get_Sum_IncreaseTot"
            End With

        Finally
            myCommand = Nothing
            If myConnection.State = ConnectionState.Open Then myConnection.Close()
        End Try

    End Function

#End Region ' "Select"

#End Region

End Class
End Namespace
