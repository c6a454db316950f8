''' <summary>
''' Table and column names that GN_AppPCSetting reads its constants from. Each value is spelled
''' exactly like the database name it stands for.
''' </summary>
Public Class DBTables
    Public Class General
        Public Const GN_AppPCSetting As String = "GN_AppPCSetting"
    End Class
End Class

Public Class DBColumns
    Public Class GN_AppPCSetting
        Public Const RowID As String = "RowID"
        Public Const ComputerName As String = "ComputerName"
        Public Const AutomaticBackUp As String = "AutomaticBackUp"
        Public Const BackUpPath As String = "BackUpPath"
    End Class
End Class
