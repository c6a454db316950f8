Imports WelmeviaLibrary
Imports WelmeviaLibrary.WelmeviaValidation

Namespace SharedSQL
Public Class Functions
#Region "Get Functions"

    ''' <summary>
    ''' Returns a GUID produced by SQL Server's NEWID() over a new connection built from
    ''' PublicVariables.CnString. If the connection or the query fails, the error text goes to
    ''' PublicVariables.LastErrorDesc_ and a GUID made locally by System.Guid.NewGuid is returned
    ''' instead. Callers therefore always receive a fresh value and must check LastErrorDesc_ to
    ''' learn which source produced it.
    ''' </summary>
    Public Shared Function Get_UniqueIdentifier() As System.Guid
        Const FunctionName_ As String = "Functions->Get_UniqueIdentifier"

        Dim Result_ As System.Guid = Nothing
        Dim Connection_ As New System.Data.SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Command_ As New System.Data.SqlClient.SqlCommand
        Try
            Dim SelectSTR_ As String = ""
            SelectSTR_ = SelectSTR_ & " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SelectSTR_ = SelectSTR_ & "SELECT NEWID() " & vbCrLf
            SelectSTR_ = SelectSTR_ & "" & vbCrLf


            Connection_.Open()

            With Command_
                .Connection = Connection_
                .CommandType = CommandType.Text
                .CommandTimeout = 2000
                .CommandText = SelectSTR_
            End With

            Dim Obj_ As Object = Command_.ExecuteScalar()
            ' A Nothing scalar leaves the default Guid value, unlike the Catch blocks, which fall
            ' back to NewGuid.
            If Obj_ Is Nothing Then
                Result_ = CType(Nothing, System.Guid)
            Else
                Result_ = CType(Obj_, System.Guid)
            End If

        Catch ex As System.Data.SqlClient.SqlException
            PublicVariables.LastErrorDesc_ = Msg.GetFarsiException(ex)
            Result_ = System.Guid.NewGuid()
        Catch ex As System.Exception
            PublicVariables.LastErrorDesc_ = Err.Description
            Result_ = System.Guid.NewGuid()
        Finally
            Command_ = Nothing

            ' Close is called only when Open succeeded; if Open itself threw, the state is still
            ' closed and this step is skipped.
            If Connection_.State = ConnectionState.Open Then
                Connection_.Close()
            End If
        End Try
        Return Result_
    End Function

    ''' <summary>
    ''' در صورتی که وجود نداشته باشد مقدار منفی یک برگشت داده می شود
    ''' </summary>
    Public Shared Function Get_RowID_By_UniqueIdentifierValue(ByVal TableName_ As String, ByVal UniqueIdentifierValue_ As String) As Long
        Const FunctionName_ As String = "Functions->Get_RowID_By_UniqueIdentifierValue"

        ' Result_ starts at -1 and is replaced only by a successful read. Both "no matching row"
        ' and any exception therefore return -1, and LastErrorDesc_ is the only way to tell them
        ' apart.
        Dim Result_ As Long = -1
        Dim Connection_ As New System.Data.SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Command_ As New System.Data.SqlClient.SqlCommand
        Try
            Dim SelectSTR_ As String = ""
            SelectSTR_ = SelectSTR_ & " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SelectSTR_ = SelectSTR_ & "SELECT A.RowID " & vbCrLf
            ' TableName_ is pasted into the SQL text, so it must be a valid table reference such
            ' as dbo.Items; only the identifier value is sent as a parameter.
            SelectSTR_ = SelectSTR_ & "FROM " & TableName_ & " A" & vbCrLf
            SelectSTR_ = SelectSTR_ & "WHERE (A.UniqueIdentifierValue = @UniqueIdentifierValue) " & vbCrLf
            SelectSTR_ = SelectSTR_ & "" & vbCrLf

            Connection_.Open()

            With Command_
                .Connection = Connection_
                .CommandType = CommandType.Text
                .CommandTimeout = 2000
                .CommandText = SelectSTR_
                .Parameters.AddWithValue("@UniqueIdentifierValue", UniqueIdentifierValue_)
            End With

            ' When several rows share the value, ExecuteScalar yields the RowID of the first row
            ' returned. That value goes through Validating.GetNumericValue with -1 as its fallback
            ' before the conversion to Long.
            Result_ = CType(Validating.GetNumericValue(Command_.ExecuteScalar(), -1), Long)

        Catch ex As System.Data.SqlClient.SqlException
            PublicVariables.LastErrorDesc_ = Msg.GetFarsiException(ex)
        Catch ex As System.Exception
            PublicVariables.LastErrorDesc_ = Err.Description
        Finally
            Command_ = Nothing

            If Connection_.State = ConnectionState.Open Then
                Connection_.Close()
            End If
        End Try
        Return Result_
    End Function
#End Region
End Class

End Namespace
