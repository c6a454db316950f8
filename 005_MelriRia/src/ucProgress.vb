''' <summary>
''' Shows that work is going on: a row of blocks with a lit block moving on every tick of its timer. ProgressTick is
''' raised on each tick while it runs, so the form can poll its worker from the UI thread.
''' </summary>
Public Class ucProgress

    Private Const BlockWidth_ As Integer = 10
    Private Position_ As Integer = 0

    ''' <summary>Raised on the UI thread on every tick between StartProgress and StopProgress.</summary>
    Public Event ProgressTick()

#Region "Properties"
    ''' <summary>The time between two ticks, in milliseconds.</summary>
    Public Property TimerInterval() As Integer
        Get
            Return TimerProgress.Interval
        End Get
        Set(ByVal value As Integer)
            TimerProgress.Interval = value
        End Set
    End Property
#End Region

#Region "Start / Stop"
    ''' <summary>Shows the control and starts ticking.</summary>
    Public Sub StartProgress()
        Position_ = 0
        Me.Visible = True
        TimerProgress.Start()
        Me.Invalidate()
    End Sub

    ''' <summary>Stops ticking and hides the control.</summary>
    Public Sub StopProgress()
        TimerProgress.Stop()
        Me.Visible = False
    End Sub
#End Region

#Region "Events"
    Private Sub TimerProgress_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles TimerProgress.Tick
        Dim Blocks_ As Integer = Math.Max(1, Me.ClientSize.Width \ BlockWidth_)
        Position_ = (Position_ + 1) Mod Blocks_
        Me.Invalidate()
        RaiseEvent ProgressTick()
    End Sub

    Private Sub ucProgress_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        Dim Blocks_ As Integer = Math.Max(1, Me.ClientSize.Width \ BlockWidth_)
        Dim Height_ As Integer = Math.Max(1, Me.ClientSize.Height - 4)
        For i As Integer = 0 To Blocks_ - 1
            ' Blocks run from the right, as the Persian forms read.
            Dim Rect_ As New Rectangle(Me.ClientSize.Width - (i + 1) * BlockWidth_ + 1, 2, BlockWidth_ - 2, Height_)
            Dim Lit_ As Boolean = TimerProgress.Enabled AndAlso (i <= Position_) AndAlso (i > Position_ - 3)
            e.Graphics.FillRectangle(If(Lit_, Brushes.SteelBlue, Brushes.LightSteelBlue), Rect_)
        Next
    End Sub
#End Region

End Class
