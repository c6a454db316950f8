' Stands in for FastReport .NET's preview window: shows the prepared report (text lines and data tables) top to bottom.
Namespace FastReport

    ''' <summary>
    ''' Unlike the FastReport preview, which shows rendered report pages, this stub lists plain
    ''' labels and read-only grids in one scrolling panel, with no paging, printing or export.
    ''' </summary>
    Friend Class PreviewForm
        Inherits Form

        Private ReadOnly m_Body As New FlowLayoutPanel

        Public Sub New(ByVal reportName As String, ByVal parts As List(Of Object))
            Me.Text = "Preview" & If(reportName.Length > 0, " - " & reportName, "")
            Me.Size = New Size(800, 600)
            Me.StartPosition = FormStartPosition.CenterScreen
            Me.RightToLeft = RightToLeft.Yes
            With m_Body
                .Dock = DockStyle.Fill
                .FlowDirection = FlowDirection.TopDown
                .WrapContents = False
                .AutoScroll = True
                .BackColor = Color.White
            End With
            Me.Controls.Add(m_Body)
            For Each part As Object In parts
                If TypeOf part Is PreviewTable Then
                    Dim pt As PreviewTable = DirectCast(part, PreviewTable)
                    m_Body.Controls.Add(New Label With {.Text = pt.Caption, .AutoSize = True, .Font = New Font(Me.Font, FontStyle.Bold)})
                    Dim grid As New DataGridView With {.ReadOnly = True, .AllowUserToAddRows = False, .AllowUserToDeleteRows = False,
                                                       .RowHeadersVisible = False, .DataSource = pt.Table,
                                                       .Height = Math.Min(400, 26 + 22 * (pt.Table.Rows.Count + 1))}
                    m_Body.Controls.Add(grid)
                Else
                    m_Body.Controls.Add(New Label With {.Text = CStr(part), .AutoSize = True})
                End If
            Next
            AddHandler m_Body.Resize, AddressOf Body_Resize
            Body_Resize(Nothing, EventArgs.Empty)
        End Sub

        ''' <summary>The tables take the width of the window.</summary>
        Private Sub Body_Resize(ByVal sender As Object, ByVal e As EventArgs)
            For Each c As Control In m_Body.Controls
                If TypeOf c Is DataGridView Then c.Width = Math.Max(100, m_Body.ClientSize.Width - 25)
            Next
        End Sub

    End Class

End Namespace
