''' <summary>
''' The program's shared state. The start (My Project/Application.Designer.vb) fills CnString from
''' CnString.txt beside the program and Main_Select and PrilaLia_UniqName from the program's
''' settings (PrilaLia.exe.config); the forms and BI_DbLayer read them.
''' </summary>
Public Module PublicVariables

#Region " Connection and errors "
    ''' <summary>
    ''' The ERP database (SqlClient connection string).
    ''' </summary>
    Public CnString As String = ""
    ''' <summary>
    ''' The last error a data layer method caught.
    ''' </summary>
    Public LastErrorDesc_ As String = ""
#End Region

#Region " Source query and report names "
    ''' <summary>
    ''' The source query whose columns are the fields a report is built from.
    ''' </summary>
    Public Main_Select As String = ""
    ''' <summary>
    ''' The reports of this source query are saved and listed under this name (PrilaLia_Report.UniqueName).
    ''' </summary>
    Public PrilaLia_UniqName As String = ""
    ''' <summary>
    ''' The names the report window's grid toolbar keeps its settings and reports under.
    ''' </summary>
    Public UcGridToolBar1_UniqName As String = "PrilaLia_FrmBI_GridEX1"
    Public UcGridToolBar1_UniqNameReport As String = "PrilaLia_FrmBI_GridEX1_Report"
    ''' <summary>
    ''' The source query's columns (no rows), read by FrmMain.
    ''' </summary>
    Public dtFields As New DataTable
#End Region

#Region " Current user "
    Public CurrentUserInfo_ As New ERP_Common.PublicVariables.UserInfo
#End Region

End Module
