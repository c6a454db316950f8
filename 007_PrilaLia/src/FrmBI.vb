' Declares the state and designer-managed members of a form: public fields for a calling form, an
' MDI parent, a new/edit mode and a row id, plus three parallel sets of four DataTables (rows,
' columns, data, filter) for unfiltered, basic-filter and advanced-filter use. The constructor
' runs InitializeComponent, and Dispose releases the component container before the base form.
Imports System


Imports System.Drawing

Imports DevComponents.DotNetBar


Imports Janus.Windows.GridEX

Imports MelriRia
Imports PrilaLia.Enums
Imports System.Windows.Forms

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class FrmBI
    Inherits System.Windows.Forms.Form

    Public CalledForm_ As System.Windows.Forms.Form = Nothing
    Public MdiParentForm_ As FrmMain = Nothing
    ''' <summary>
    ''' Starts as NewMode until a caller assigns another mode.
    ''' </summary>
    Public FormMode_ As FrmNewEditModes = FrmNewEditModes.NewMode
    ''' <summary>
    ''' Starts at -1 until a row id is assigned.
    ''' </summary>
    Public RowID_ As Long = -1
    '------------------
    Public dtColumns_Rows As DataTable = New DataTable
    Public dtColumns_Columns As DataTable = New DataTable
    Public dtColumns_Data As DataTable = New DataTable
    Public dtColumns_Filter As DataTable = New DataTable
    '------------------
    Public dtColumns_Rows_BasicFilter As DataTable = New DataTable
    Public dtColumns_Columns_BasicFilter As DataTable = New DataTable
    Public dtColumns_Data_BasicFilter As DataTable = New DataTable
    Public dtColumns_Filter_BasicFilter As DataTable = New DataTable
    '------------------
    Public dtColumns_Rows_AdvancedFilter As DataTable = New DataTable
    Public dtColumns_Columns_AdvancedFilter As DataTable = New DataTable
    Public dtColumns_Data_AdvancedFilter As DataTable = New DataTable
    Public dtColumns_Filter_AdvancedFilter As DataTable = New DataTable
    '------------------
    Private dtBI As DataTable = New DataTable
    Private dtBI_01 As DataTable = New DataTable
    '------------------
    Public Current_BasicFilter_DataTabale_ As Current_BasicFilter_DataTabale
    Public Current_AdvancedFilter_DataTabale_ As Current_AdvancedFilter_DataTabale
    ''' <summary>
    ''' Starts as True.
    ''' </summary>
    Private IsShowMaximized_ As Boolean = True
    Private WhereCondition_ As String
#Region " Windows Form Designer generated code "

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
    End Sub

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Try/Finally makes MyBase.Dispose run even if disposing the container throws.
        Try
            ' The container is disposed only on an explicit Dispose call, when disposing is True,
            ' and only if it was created.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' WithEvents lets event handlers attach to these controls through Handles clauses.
    ''' </summary>
    Friend WithEvents btnPrint As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents ProgressBarItem1 As DevComponents.DotNetBar.ProgressBarItem
    Friend WithEvents btnGridEXGroupBoxVisible As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents btnSaveReport As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents btnSaveReportAs As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents LabelX1 As DevComponents.DotNetBar.LabelX
    Friend WithEvents txtRowName As DevComponents.DotNetBar.Controls.TextBoxX
    Friend WithEvents chkIsActive As DevComponents.DotNetBar.Controls.CheckBoxX
#End Region


End Class
