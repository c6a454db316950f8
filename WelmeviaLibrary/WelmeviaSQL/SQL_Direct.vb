Namespace WelmeviaSQL

    ''' <summary>Runs a query directly on a connection string.</summary>
    Public Class SQL_Direct

#Region " ReturnDataset "
        ' Opens its own connection, fills the query's result into a DataSet under TableName_ and closes it.
        ' Errors are left to the caller.
        Public Shared Function ReturnDataset(ByVal ConnectionString_ As String, ByVal SQL_ As String, ByVal TableName_ As String) As DataSet
            Dim DS_ As New DataSet
            Using Cn_ As New SqlConnection(ConnectionString_)
                Using Cmd_ As New SqlCommand(SQL_, Cn_)
                    Cmd_.CommandType = CommandType.Text
                    Using DA_ As New SqlDataAdapter(Cmd_)
                        DA_.Fill(DS_, TableName_)
                    End Using
                End Using
            End Using
            Return DS_
        End Function
#End Region

    End Class

End Namespace
