Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Math
Imports ERP_Common
Imports WelmeviaLibrary.WelmeviaSQL
Namespace Treasury
Public Class TR_Fix_RecPayHType
    ''' <summary>
    ''' Prefix for the routine name written to PublicVariables.Err_.ErrRutine; each catch block
    ''' appends its own method name, such as "Select_All".
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Treasury.TR_Fix_RecPayHType."

    ''' <summary>
    ''' Table name passed to SQL_Builder.Build_SelectAll_Command in Select_By_RowID.
    ''' </summary>
    Public Const TableName_ As String = "TR_Fix_RecPayHType"

    ''' <summary>
    ''' Column-name constants for TR_Fix_RecPayHType, so callers can index returned DataTable
    ''' columns without hard-coding strings.
    ''' </summary>
    Public Const RowID As String = "RowID"
    Public Const TR_Fix_RecPayType_ID As String = "TR_Fix_RecPayType_ID"
    Public Const RowName As String = "RowName"
    Public Const Caption As String = "Caption"
    Public Const RowDesc As String = "RowDesc"
    Public Const UniqueIdentifierValue As String = "UniqueIdentifierValue"

    Private Transaction_ As Global.System.Data.SqlClient.SqlTransaction
    Private Connection_ As Global.System.Data.SqlClient.SqlConnection
    Public Property Transaction() As Global.System.Data.SqlClient.SqlTransaction
        Get
            Return Transaction_
        End Get
        Set(ByVal Value As Global.System.Data.SqlClient.SqlTransaction)
            Transaction_ = Value
        End Set
    End Property
    Public Property Connection() As Global.System.Data.SqlClient.SqlConnection
        Get
            Return Connection_
        End Get
        Set(ByVal Value As Global.System.Data.SqlClient.SqlConnection)
            Connection_ = Value
        End Set
    End Property


    ''' <summary>
    ''' Only stores the given transaction and connection; neither select method in this class reads
    ''' them.
    ''' </summary>
    Public Sub New(ByVal _Transaction As Global.System.Data.SqlClient.SqlTransaction, ByVal _Connection As Global.System.Data.SqlClient.SqlConnection)
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub
    Public Sub New()

    End Sub


    ''' <summary>
    ''' Returns the rows whose RowID equals RowID_, read on a new connection built from
    ''' PublicVariables.CnString that is opened and closed inside this call.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable
        Dim Result_DS As New Data.DataSet
        Dim Result_DA As New Data.SqlClient.SqlDataAdapter
        Dim Cn_ As New Data.SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Cmd_ As New Data.SqlClient.SqlCommand
        Try
            Cn_.Open()
            ' The builder returns a new command for TableName_ filtered by the @RowID placeholder,
            ' so the parameter must be added after this assignment.
            Cmd_ = SQL_Builder.Build_SelectAll_Command(TableName_, " RowID = @RowID ")
            Cmd_.Connection = Cn_
            Cmd_.Parameters.AddWithValue("@RowID", RowID_)
            Result_DA.SelectCommand = Cmd_
            Result_DA.Fill(Result_DS)

        Catch SqlExp As SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = SqlExp.Message
            ' Joins the VB Err number and the SQL error code with a slash, giving for example
            ' "5/-2146232060".
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
            Throw
        Catch Exp As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
            Throw
        Finally
            Cmd_.Dispose()
            Result_DA.Dispose()
            ' Close runs only when Open succeeded; if Open threw, the state is not Open and the
            ' close step is skipped.
            If Cn_.State = ConnectionState.Open Then Cn_.Close()
        End Try

        ' Reached only when no exception occurred; Fill has put the query result into the first
        ' table of the DataSet.
        Return Result_DS.Tables(0)
    End Function

    ''' <summary>
    ''' Returns the rows of one TR_Fix_RecPayType, further filtered by the caller's Where_ fragment,
    ''' read on a connection of its own.
    ''' </summary>
    Public Function Select_All(ByVal TR_Fix_RecPayType_ID_ As Enums.TR_Fix_RecPayType, ByVal Where_ As String) As DataTable
        Dim Result_DS As New Data.DataSet
        Dim Result_DA As New Data.SqlClient.SqlDataAdapter
        Dim Cn_ As New Data.SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Cmd_ As New Data.SqlClient.SqlCommand
        Try
            ' The inner query fixes the type filter; the outer query exposes its columns as Q so
            ' Where_ can refer to them by plain name.
            Dim SubQuery_ As String = ""
            SubQuery_ &= "SELECT A.*" & vbCrLf
            SubQuery_ &= "FROM TR_Fix_RecPayHType A " & vbCrLf
            SubQuery_ &= "WHERE (A.TR_Fix_RecPayType_ID = @TR_Fix_RecPayType_ID)" & vbCrLf
            SubQuery_ &= vbCrLf


            Dim CmdText_ As String = ""
            ' READ UNCOMMITTED lets this read take no shared locks, so it can return rows that
            ' other transactions have not yet committed.
            CmdText_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            CmdText_ &= "SELECT * FROM " & vbCrLf
            CmdText_ &= "(" & SubQuery_ & ")Q" & vbCrLf
            ' "(1=1)" lets Where_ be empty or begin with AND; for example " AND RowName = 'X'"
            ' yields "WHERE (1=1) AND RowName = 'X'".
            CmdText_ &= "WHERE (1=1) " & vbCrLf
            ' Where_ is inserted as raw SQL text, so it must be a complete clause fragment.
            CmdText_ &= Where_ & vbCrLf
            CmdText_ &= vbCrLf


            Cn_.Open()
            Cmd_.Connection = Cn_
            Cmd_.CommandType = CommandType.Text
            Cmd_.CommandText = CmdText_
            ' AddWithValue takes the enum's type from its underlying integer type, so the
            ' parameter carries the enum's numeric value.
            Cmd_.Parameters.AddWithValue("@TR_Fix_RecPayType_ID", TR_Fix_RecPayType_ID_)
            Result_DA.SelectCommand = Cmd_
            Result_DA.Fill(Result_DS)

        Catch SqlExp As SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = SqlExp.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_All"
            Throw
        Catch Exp As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_All"
            Throw
        Finally
            Cmd_.Dispose()
            Result_DA.Dispose()
            If Cn_.State = ConnectionState.Open Then Cn_.Close()
        End Try

        Return Result_DS.Tables(0)
    End Function

End Class
End Namespace
