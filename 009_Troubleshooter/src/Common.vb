''' <summary>
''' The connection string templates that FrmConnectionStringBuilder fills: **SqlInstanceName**,
''' **DatabaseName**, **SqlUserName** and **SqlUserPassword** are replaced by the chosen server,
''' the database (ERPDB or master) and the SQL login.
''' </summary>
Public Module Common

#Region " Connection string templates "
    ''' <summary>
    ''' Single-user mode: the Windows login of the user running the program.
    ''' </summary>
    Public ConnectionString_WindowsAuthentication As String = "Data Source=**SqlInstanceName**;Initial Catalog=**DatabaseName**;Integrated Security=True"
    ''' <summary>
    ''' Network mode: a SQL Server login.
    ''' </summary>
    Public ConnectionString_SqlServerAuthentication As String = "Data Source=**SqlInstanceName**;Initial Catalog=**DatabaseName**;User ID=**SqlUserName**;Password=**SqlUserPassword**"
#End Region

End Module
