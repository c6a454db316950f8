' Presents a connection dialog in which the user picks a data source, SQL Server or Excel, and for
' SQL Server an authentication mode, with the form showing or enabling only the inputs that choice
' needs. Loading runs FormLoadEvents, which maximizes the window if asked and then calls the setup
' steps in a fixed order, filling the two combo boxes before settings are loaded. The two
' SelectedIndexChanged handlers share the credential controls: the data-source handler resets them
' and passes control to the authentication handler, which alone decides whether user name and
' password are enabled. Each event handler catches exceptions and records only the message in
' PublicVariables.LastErrorDesc_, so they do not propagate.
Imports DevComponents.DotNetBar
Imports DevComponents.DotNetBar.Controls
Public Class FrmConnectToDataBase
    Public CalledForm_ As System.Windows.Forms.Form = Nothing
    ''' <summary>
    ''' Defaults to True, so the form opens maximized unless the caller sets IsShowMaximized to
    ''' False before the form loads.
    ''' </summary>
    Private IsShowMaximized_ As Boolean = True
    Private WhereCondition_ As String

#Region "(( Windows Form Designer generated code ))"

    Public Sub New()
        InitializeComponent()
        'Add any initialization after the InitializeComponent() call.
    End Sub

#End Region

#Region "(( Windows Form Events ))"

    Public Property IsShowMaximized() As Boolean
        Get
            Return IsShowMaximized_
        End Get
        Set(ByVal value As Boolean)
            IsShowMaximized_ = value
        End Set
    End Property

    Public Property WhereCondition() As String
        Get
            Return WhereCondition_
        End Get
        Set(ByVal value As String)
            WhereCondition_ = value
        End Set
    End Property

    ''' <summary>
    ''' Settings are saved on every close path, and a failure is only recorded, so it does not
    ''' interrupt the close.
    ''' </summary>
    Private Sub ThisForm_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        Try

            SaveSettings()

        Catch ex As Exception
            PublicVariables.LastErrorDesc_ = ex.Message
        End Try

    End Sub

    ''' <summary>
    ''' Escape and F2 return early, and F3 matches but runs nothing, so for now no key changes the
    ''' form.
    ''' </summary>
    Private Sub ThisForm_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        Try

            Select Case e.KeyCode
                Case Windows.Forms.Keys.Escape
                    Exit Sub
                Case Windows.Forms.Keys.F2
                    Exit Sub
                Case Windows.Forms.Keys.F3
            End Select

        Catch ex As Exception
            PublicVariables.LastErrorDesc_ = ex.Message
        End Try
    End Sub

    Private Sub ThisForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try

            FormLoadEvents()

        Catch ex As Exception
            PublicVariables.LastErrorDesc_ = ex.Message
        End Try
    End Sub

#End Region

#Region "(( Form Load Function ))"

    Private Function Validating_() As Boolean

        Return True

    End Function

    ''' <summary>
    ''' Fill_Combo runs before LoadSettings, so any restored values can replace the default
    ''' selections made while filling.
    ''' </summary>
    Private Sub FormLoadEvents()

        If IsShowMaximized_ = True Then
            Me.WindowState = FormWindowState.Maximized
        End If

        FormLoad_Validation()

        Set_ucf_Properties()

        Fill_Combo()

        Fill_Grid()

        SetUserAccess()

        LoadSettings()

    End Sub

    Private Sub CLEAR_DATA_()

    End Sub

    Public Sub Fill_Grid()

    End Sub

    Private Sub Fill_Combo()
        Try

            With cboDataSource
                .Items.Add("Microsoft SQL Server")
                .Items.Add("Microsoft Excel")
                ' Moving from -1 to 0 raises cboDataSource_SelectedIndexChanged here, while
                ' cboAuthenticationMode is still empty: its index is -1, so the credentials stay
                ' disabled and only the parameters panel is shown.
                .SelectedIndex = 0
            End With

            With cboAuthenticationMode
                .Items.Add("Windows Authentication")
                .Items.Add("SQL Server Authentication")
                ' This raises the authentication handler again with index 0, Windows
                ' Authentication, which leaves user name and password disabled as the starting
                ' state.
                .SelectedIndex = 0
            End With

        Catch ex As Exception
            PublicVariables.LastErrorDesc_ = ex.Message
        End Try
    End Sub

    Private Sub Set_ucf_Properties()
        Try

        Catch ex As Exception
            PublicVariables.LastErrorDesc_ = ex.Message
        End Try
    End Sub

    Private Sub FormLoad_Validation()
        Try

        Catch ex As Exception
            PublicVariables.LastErrorDesc_ = ex.Message
        End Try
    End Sub

    Private Sub LoadSettings()
        Try

        Catch ex As Exception
            PublicVariables.LastErrorDesc_ = ex.Message
        End Try
    End Sub

    Private Sub SaveSettings()
        Try

        Catch ex As Exception
            PublicVariables.LastErrorDesc_ = ex.Message
        End Try
    End Sub

#End Region

#Region "(( Form User Access ))"

    Private Sub SetUserAccess()
        Try

        Catch ex As Exception
            PublicVariables.LastErrorDesc_ = ex.Message
        End Try
    End Sub

#End Region

    Private Sub cboDataSource_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboDataSource.SelectedIndexChanged
        Try

            ' Both controls start hidden, so at most one is visible afterwards. Index 0 (SQL
            ' Server) shows the parameters panel with the credentials that its authentication mode
            ' allows, index 1 (Excel) shows the Properties button, and an index of -1 leaves both hidden.
            Panel_ConnectionParameters.Visible = False
            btnConnectionProperties.Visible = False
            txtUserName.Enabled = False
            txtPassword.Enabled = False
            lblUserName.Enabled = False
            lblPassword.Enabled = False
            Select Case cboDataSource.SelectedIndex
                Case 0
                    Panel_ConnectionParameters.Visible = True
                    cboAuthenticationMode_SelectedIndexChanged(sender, e)
                Case 1
                    btnConnectionProperties.Visible = True
            End Select

        Catch ex As Exception
            PublicVariables.LastErrorDesc_ = ex.Message
        End Try
    End Sub

    Private Sub cboAuthenticationMode_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboAuthenticationMode.SelectedIndexChanged
        Try
            ' Disabling first makes index 0 and index -1 both end with the credentials disabled;
            ' only index 1 turns all four controls back on.
            txtUserName.Enabled = False
            txtPassword.Enabled = False
            lblUserName.Enabled = False
            lblPassword.Enabled = False
            Select Case cboAuthenticationMode.SelectedIndex
                Case 0
                    'Windows Authentication
                Case 1
                    'SQL Server Authentication
                    txtUserName.Enabled = True
                    txtPassword.Enabled = True
                    lblUserName.Enabled = True
                    lblPassword.Enabled = True
            End Select

        Catch ex As Exception
            PublicVariables.LastErrorDesc_ = ex.Message
        End Try
    End Sub
End Class
