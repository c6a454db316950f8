Imports System.ComponentModel

''' <summary>
''' A box for a Persian date "yyyy/mm/dd" and a button that opens a picker of Persian dates (FrmFarsiDatePicker).
''' </summary>
Public Class ucFarsiDate

#Region "Properties"
    ''' <summary>What Value reads while the box is empty.</summary>
    Private Const EmptyValue_ As String = "    /  /"

    ''' <summary>
    ''' The date shown, "yyyy/mm/dd"; "    /  /" while the box is empty. Setting an empty value (or the empty mask) clears
    ''' the box; a value that is not a valid Persian date (FarsiDate.Test_Date) is refused and the box keeps its date.
    ''' </summary>
    Public Property Value() As String
        Get
            Return txtDate.Text
        End Get
        Set(ByVal value As String)
            Dim Text_ As String = If(value, "")
            If Text_.Replace("/", "").Trim = "" Then
                txtDate.Text = ""
                Exit Property
            End If
            If WelmeviaLibrary.FarsiDate.Test_Date(Text_) <> "" Then Exit Property
            txtDate.Text = WelmeviaLibrary.FarsiDate.Fa_Date(WelmeviaLibrary.FarsiDate.En_Date(Text_))
        End Set
    End Property

    ''' <summary>Whether the button that opens the date picker can be pressed.</summary>
    Public Property ButtonEnabled() As Boolean
        Get
            Return btnSelectDate.Enabled
        End Get
        Set(ByVal value As Boolean)
            btnSelectDate.Enabled = value
        End Set
    End Property

    Private LostFocusAfterSelect_ As Boolean = False
    ''' <summary>True: after a date is picked the focus moves on to the next control; False: it returns to the box.</summary>
    Public Property LostFocusAfterSelect() As Boolean
        Get
            Return LostFocusAfterSelect_
        End Get
        Set(ByVal value As Boolean)
            LostFocusAfterSelect_ = value
        End Set
    End Property
#End Region

#Region "Events"
    ''' <summary>A date typed into the box must be a valid Persian date (or the box left empty).</summary>
    Private Sub txtDate_Validating(ByVal sender As Object, ByVal e As CancelEventArgs) Handles txtDate.Validating
        If Me.Value = EmptyValue_ Then Exit Sub
        Dim Reason_ As String = WelmeviaLibrary.FarsiDate.Test_Date(Me.Value)
        If Reason_ <> "" Then
            WelmeviaLibrary.Msg.Err(Reason_, "خطا")
            e.Cancel = True
        End If
    End Sub

    Private Sub btnSelectDate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSelectDate.Click
        Dim FrmX As New FrmFarsiDatePicker
        Try
            If WelmeviaLibrary.FarsiDate.Test_Date(Me.Value) = "" Then
                FrmX.SelectedDate = Me.Value
            Else
                FrmX.SelectedDate = WelmeviaLibrary.FarsiDate.strFarsiDate()
            End If
            FrmX.Location = Me.PointToScreen(New Point(0, Me.Height))
            If FrmX.ShowDialog() <> DialogResult.OK Then Exit Try
            Me.Value = FrmX.SelectedDate
            If (LostFocusAfterSelect_ = True) AndAlso (Me.Parent IsNot Nothing) Then
                Me.Parent.SelectNextControl(Me, True, True, True, True)
            Else
                txtDate.Focus()
            End If
        Catch ex As Exception
            WelmeviaLibrary.Msg.Err(ex.Message, "خطا")
        Finally
            FrmX.Dispose()
        End Try
    End Sub
#End Region

End Class
