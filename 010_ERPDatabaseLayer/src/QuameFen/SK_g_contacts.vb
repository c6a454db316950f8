Imports WelmeviaLibrary.WelmeviaSQL
Imports ERP_Common
Imports System.Data.SqlClient

Namespace QuameFen
''' <summary>
''' Data-access class for the SK_g_contacts table, with its column names held as Public Const
''' strings. Insert_, Update_ and Delete_ run on the Connection and Transaction the caller has set.
''' The Select methods open their own connection from PublicVariables.CnString. Failures are
''' recorded in the shared PublicVariables.Err_ object.
''' </summary>
Public Class SK_g_contacts

    ''' <summary>
    ''' Prefix joined with a method name to fill ErrRutine, for example
    ''' "ERP_DatabaseLayer.QuameFen.SK_g_contacts.Insert_".
    ''' </summary>
    Const ClassFullName_ As String = "ERP_DatabaseLayer.QuameFen.SK_g_contacts."
    Public Const TableName_ As String = "SK_g_contacts"
    ''' <summary>
    ''' Column-name constants that the write methods pass to SQL_Builder as field names, so each
    ''' must match a column of the table exactly.
    ''' </summary>
    Public Const ID As String = "ID"
    Public Const Name As String = "Name"
    Public Const Organization As String = "Organization"
    Public Const PhoneNum1 As String = "PhoneNum1"
    Public Const PhoneNum2 As String = "PhoneNum2"
    Public Const Fax As String = "Fax"
    Public Const Address As String = "Address"
    Public Const Email As String = "Email"
    Public Const codeEghtesadi As String = "codeEghtesadi"
    Public Const Memo As String = "Memo"
    Public Const CodeMoeenID As String = "CodeMoeenID"
    Public Const CodeTafziliID As String = "CodeTafziliID"

    ''' <summary>
    ''' Set these through the constructor or the properties before calling the write methods. A
    ''' Nothing connection makes ExecuteNonQuery throw, and that method then records the error in
    ''' Err_ and returns False.
    ''' </summary>
    Private Transaction_ As SqlTransaction
    Private Connection_ As SqlConnection

    Public Property Transaction() As SqlTransaction
        Get
            Return Transaction_
        End Get
        Set(value As SqlTransaction)
            Transaction_ = value
        End Set
    End Property

    Public Property Connection() As SqlConnection
        Get
            Return Connection_
        End Get
        Set(value As SqlConnection)
            Connection_ = value
        End Set
    End Property

    ''' <summary>
    ''' Binds the write methods to a caller's open connection and transaction, so several writes can
    ''' commit or roll back together.
    ''' </summary>
    Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
        Me.Transaction = _Transaction
        Me.Connection = _Connection
    End Sub
    ''' <summary>
    ''' Leaves both fields Nothing, which is enough for the Select and Can methods because they
    ''' build their own connection.
    ''' </summary>
    Public Sub New()

    End Sub
    ''' <summary>
    ''' Inserts one contact row from nine values and returns True only if ExecuteNonQuery completes
    ''' without throwing. On any exception it fills PublicVariables.Err_ and returns False instead
    ''' of rethrowing.
    ''' </summary>
    Public Function Insert_(Name_ As String, Organization_ As String, PhoneNum1_ As String, PhoneNum2_ As String, Fax_ As String, Address_ As String, Email_ As String, codeEghtesadi_ As String, Memo_ As String) As Boolean
        Dim ret As Boolean = False
        Dim sqlCom As SqlCommand = Nothing

        Try

            ' Names and values are paired by position, so both arrays must keep the same order and
            ' length.
            Dim fldsN() As Object = {Name, Organization, PhoneNum1, PhoneNum2, Fax, Address, Email, codeEghtesadi, Memo}
            Dim fldsV() As Object = {Name_, Organization_, PhoneNum1_, PhoneNum2_, Fax_, Address_, Email_, codeEghtesadi_, Memo_}

            sqlCom = SQL_Builder.Build_Insert_Command(TableName_, fldsN, fldsV)
            sqlCom.Connection = Connection_
            sqlCom.Transaction = Transaction_

            sqlCom.ExecuteNonQuery()
            ret = True

        Catch SqlExp As SqlException
            With PublicVariables.Err_
                .ErrDesc = SqlExp.Message
                ' For SQL errors the number joins the VB Err.Number and the SqlException ErrorCode
                ' with a slash.
                .ErrNumber = Err.Number & " / " & SqlExp.ErrorCode
                .ErrRutine = ClassFullName_ & "Insert_"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Insert_"
            End With
        Finally
            ' Disposed only if the builder returned a command; an exception before that leaves
            ' sqlCom as Nothing.
            If sqlCom IsNot Nothing Then sqlCom.Dispose()
        End Try

        Return ret
    End Function
    ''' <summary>
    ''' Writes the same nine columns as Insert_, but only to the row whose ID equals ID_. It returns
    ''' True only when at least one row changed, so an ID that matches nothing gives False and
    ''' leaves Err_ untouched.
    ''' </summary>
    Public Function Update_(ID_ As Long, Name_ As String, Organization_ As String, PhoneNum1_ As String, PhoneNum2_ As String, Fax_ As String, Address_ As String, Email_ As String, codeEghtesadi_ As String, Memo_ As String) As Boolean
        Dim ret As Boolean = False
        Dim sqlCom As SqlCommand = Nothing

        Try


            Dim fldsN() As Object = {Name, Organization, PhoneNum1, PhoneNum2, Fax, Address, Email, codeEghtesadi, Memo}
            Dim fldsV() As Object = {Name_, Organization_, PhoneNum1_, PhoneNum2_, Fax_, Address_, Email_, codeEghtesadi_, Memo_}

            ' The WHERE text names the @ID placeholder, which gets its value after the command is
            ' built and just before it runs.
            Dim Where_ As String = "(ID = @ID)"

            sqlCom = SQL_Builder.Build_Update_Command(TableName_, fldsN, fldsV, Where_)
            sqlCom.Connection = Connection_
            sqlCom.Transaction = Transaction_

            sqlCom.Parameters.AddWithValue("@ID", ID_)

            If sqlCom.ExecuteNonQuery() > 0 Then ret = True
        Catch SqlExp As SqlException
            With PublicVariables.Err_
                .ErrDesc = SqlExp.Message
                .ErrNumber = Err.Number & " / " & SqlExp.ErrorCode
                .ErrRutine = ClassFullName_ & "Update_"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Update_"
            End With
        Finally
            If sqlCom IsNot Nothing Then sqlCom.Dispose()
        End Try

        Return ret
    End Function
    ''' <summary>
    ''' Deletes by ID and returns True only when one or more rows were removed. A missing ID gives
    ''' False, and so does an error, which is recorded in Err_.
    ''' </summary>
    Public Function Delete_(ID_ As Long) As Boolean

        Dim ret As Boolean = False
        Dim sqlCom As New SqlCommand

        Try
            Dim flds() As Object = {ID}
            Dim Vals() As Object = {ID_}

            sqlCom = SQL_Builder.Build_Delete_Command(TableName_, flds, Vals)
            sqlCom.Connection = Connection_
            sqlCom.Transaction = Transaction_

            If sqlCom.ExecuteNonQuery > 0 Then ret = True

        Catch SqlExp As SqlException
            With PublicVariables.Err_
                .ErrDesc = SqlExp.Message
                .ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
                .ErrRutine = ClassFullName_ & "Delete_"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                ' Here ErrDesc comes from the VB Err object rather than from ex.Message.
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Delete_"
            End With
        Finally
            sqlCom.Dispose()
        End Try

        Return ret
    End Function

    ''' <summary>
    ''' Reads the row with this ID on a fresh connection, outside any transaction set on this
    ''' object. Unlike the write methods, it records an error in Err_ and then rethrows. It returns
    ''' the first table of the DataSet, which is empty when the ID is absent.
    ''' </summary>
    Public Function Select_By_RowID(ID_ As Long) As DataTable
        Dim sqlDT As New DataSet
        Dim sqlDA As New SqlDataAdapter
        Dim sqlCN As New SqlConnection(PublicVariables.CnString)
        Dim sqlCom As New SqlCommand

        Try
            sqlCN.Open()
            sqlCom = SQL_Builder.Build_SelectAll_Command(TableName_, ID & " = @ID")
            sqlCom.Connection = sqlCN
            sqlCom.Parameters.AddWithValue("@ID", ID_)
            sqlDA.SelectCommand = sqlCom
            sqlDA.Fill(sqlDT)

        Catch SqlExp As SqlException
            With PublicVariables.Err_
                .ErrDesc = SqlExp.Message
                .ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
            Throw

        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
            Throw
        Finally
            sqlCom.Dispose()
            sqlDA.Dispose()
            ' The connection is closed here whether the read worked or threw, but only if Open
            ' succeeded.
            If sqlCN.State = ConnectionState.Open Then sqlCN.Close()
        End Try

        Return sqlDT.Tables(0)
    End Function

    ''' <summary>
    ''' Where_ is appended as written after "WHERE (1=1)", so it must be empty or start with a
    ''' connector, for example "AND Name LIKE N'%a%'". It filters the wrapped query Q, whose columns
    ''' are all those of SK_g_contacts.
    ''' </summary>
    Public Function Select_All(Where_ As String) As DataTable

        Dim sqlDT As New DataSet
        Dim sqlDA As New SqlDataAdapter
        Dim sqlCN As New SqlConnection(PublicVariables.CnString)
        Dim sqlCom As New SqlCommand
        Try
            Dim strSelectMain As String = ""

            strSelectMain &= "SELECT A.*" & vbCrLf
            strSelectMain &= "FROM SK_g_contacts A " & vbCrLf
            strSelectMain &= "WHERE (1=1)" & vbCrLf
            strSelectMain &= "" & vbCrLf

            Dim strSelect As String = ""

            ' READ UNCOMMITTED lets this read see rows that other transactions have not yet
            ' committed, and it does not wait on their locks.
            strSelect &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            strSelect &= "SELECT * FROM " & vbCrLf
            ' Wrapping the inner select as the derived table Q lets Where_ refer to its columns by
            ' plain name.
            strSelect &= "(" & strSelectMain & ")Q" & vbCrLf

            strSelect &= "WHERE (1=1) " & vbCrLf
            strSelect &= "" & Where_ & vbCrLf
            strSelect &= "" & vbCrLf


            sqlCN.Open()
            sqlCom.Connection = sqlCN
            sqlCom.CommandType = CommandType.Text
            sqlCom.CommandText = strSelect
            sqlDA.SelectCommand = sqlCom
            sqlDA.Fill(sqlDT)

        Catch SqlExp As SqlException
            With PublicVariables.Err_
                .ErrDesc = SqlExp.Message
                .ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_All"
            End With
            Throw

        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_All"
            End With
            Throw
        Finally
            sqlCom.Dispose()
            sqlDA.Dispose()
            If sqlCN.State = ConnectionState.Open Then sqlCN.Close()
        End Try

        Return sqlDT.Tables(0)
    End Function

    ''' <summary>
    ''' Clears Err_, then checks that the row still exists. If it doesn't, a not-found message goes
    ''' into ErrDesc and is shown through MsgErr when IsShowErrMsg_ is True. Exceptions from
    ''' Select_By_RowID reach the caller.
    ''' </summary>
    Public Function CanEdit(RowID_ As Long, IsShowErrMsg_ As Boolean) As Boolean
        Dim ret As Boolean = False
        PublicVariables.Err_.ClearErr()

        If Select_By_RowID(RowID_).Rows.Count = 0 Then
            PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
        Else
            ret = True
        End If

        ' The message is shown only when the check failed and the caller asked for it; the caller
        ' can still read Err_ afterwards either way.
        If ret = False And IsShowErrMsg_ = True Then PublicVariables.Err_.MsgErr()
        Return ret
    End Function
    ''' <summary>
    ''' Runs the same existence check as CanEdit with a delete-specific message; only the presence
    ''' of the row is checked.
    ''' </summary>
    Public Function CanDelete(RowID_ As Long, IsShowErrMsg_ As Boolean) As Boolean
        Dim ret As Boolean = False
        PublicVariables.Err_.ClearErr()

        If Select_By_RowID(RowID_).Rows.Count = 0 Then PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد" Else ret = True

        If ret = False And IsShowErrMsg_ = True Then PublicVariables.Err_.MsgErr()
        Return ret
    End Function
End Class

End Namespace
