' Stands in for Janus GridEX: Janus.Windows.GridEX.GridEX, a DataGridView that shows its DataSource with a column for
' each column of its RootTable (designed in the layout, added by code, or else one for each data column).
Namespace Janus.Windows.GridEX

    Public Class GridEX
        Inherits DataGridView

        Private ReadOnly rootTable_ As GridEXTable
        Private dataSource_ As Object
        Private layout_ As GridEXLayout
        Private selectionMode_ As Global.Janus.Windows.GridEX.SelectionMode = Global.Janus.Windows.GridEX.SelectionMode.One
        Private allowEdit_ As InheritableBoolean = InheritableBoolean.Default
        Private rowHeaders_ As InheritableBoolean = InheritableBoolean.Default

        Public Event RowDoubleClick As RowActionEventHandler
        Public Event ColumnButtonClick As ColumnActionEventHandler

        Public Sub New()
            MyBase.New()
            rootTable_ = New GridEXTable(Me)
            AutoGenerateColumns = False
            AllowUserToAddRows = False
            AllowUserToDeleteRows = False
            MyBase.SelectionMode = DataGridViewSelectionMode.FullRowSelect
            MyBase.MultiSelect = False
            MyBase.ReadOnly = False
            SelectedItems = New GridEXSelectedItemCollection(Me)
            TotalRowFormatStyle = New GridEXFormatStyle
        End Sub

#Region "Data and columns"
        Public Shadows Property DataSource As Object
            Get
                Return dataSource_
            End Get
            Set(ByVal value As Object)
                dataSource_ = value
                ' Like Janus's retrieving of the structure: with no bound column designed, each data column gets one.
                Dim table As DataTable = TryCast(value, DataTable)
                If table Is Nothing AndAlso TypeOf value Is DataView Then table = DirectCast(value, DataView).Table
                If table IsNot Nothing AndAlso Not rootTable_.Columns.Any(Function(c) c.DataMember <> "") Then
                    For Each dc As DataColumn In table.Columns
                        rootTable_.Columns.AddWithoutBuild(New GridEXColumn With {.Key = dc.ColumnName, .Caption = dc.Caption, .DataMember = dc.ColumnName})
                    Next
                End If
                MyBase.DataSource = Nothing
                BuildGridColumns()
                MyBase.DataSource = value
                ClearSelection()
                If RowCount > 0 Then MoveToRowIndex(0)
            End Set
        End Property

        Public ReadOnly Property RootTable As GridEXTable
            Get
                Return rootTable_
            End Get
        End Property

        Public ReadOnly Property CurrentTable As GridEXTable
            Get
                Return rootTable_
            End Get
        End Property

        ''' <summary>The designed layout; its columns become the RootTable's columns.</summary>
        Public Property DesignTimeLayout As GridEXLayout
            Get
                Return layout_
            End Get
            Set(ByVal value As GridEXLayout)
                layout_ = value
                If value Is Nothing Then Exit Property
                For Each col As GridEXColumn In value.ReadColumns()
                    rootTable_.Columns.AddWithoutBuild(col)
                Next
                BuildGridColumns()
            End Set
        End Property

        ''' <summary>The RootTable's selector column (ActAsSelector), if it has one.</summary>
        Friend ReadOnly Property SelectorColumn As GridEXColumn
            Get
                Return rootTable_.Columns.FirstOrDefault(Function(c) c.ActAsSelector)
            End Get
        End Property

        ''' <summary>Makes the DataGridView's columns from the RootTable's columns.</summary>
        Friend Sub BuildGridColumns()
            MyBase.Columns.Clear()
            ' The RootTable's HeaderLines: each caption gets that many lines.
            ColumnHeadersDefaultCellStyle.WrapMode = If(rootTable_.HeaderLines > 1, DataGridViewTriState.True, DataGridViewTriState.False)
            ColumnHeadersHeight = Math.Max(1, rootTable_.HeaderLines) * Font.Height + 10
            For Each col As GridEXColumn In rootTable_.Columns
                Dim gc As DataGridViewColumn
                If col.ActAsSelector Then
                    gc = New DataGridViewCheckBoxColumn With {.ReadOnly = False}
                ElseIf col.ButtonStyle = ButtonStyle.EllipsisButton Then
                    gc = New DataGridViewButtonColumn With {.Text = col.ButtonText}
                Else
                    gc = New DataGridViewTextBoxColumn With {.DataPropertyName = col.DataMember, .ReadOnly = (allowEdit_ = InheritableBoolean.False)}
                    gc.DefaultCellStyle.Format = col.FormatString
                End If
                gc.Name = col.Key
                gc.HeaderText = col.Caption
                gc.Visible = col.Visible
                If col.Width > 0 Then gc.Width = col.Width
                gc.SortMode = If(col.AllowSort AndAlso Not col.ActAsSelector, DataGridViewColumnSortMode.Automatic, DataGridViewColumnSortMode.NotSortable)
                MyBase.Columns.Add(gc)
            Next
        End Sub
#End Region

#Region "Rows and moving"
        Public Shadows ReadOnly Property CurrentRow As GridEXRow
            Get
                If MyBase.CurrentRow Is Nothing Then Return Nothing
                Return New GridEXRow(Me, MyBase.CurrentRow.Index)
            End Get
        End Property

        Public Function GetRow(ByVal rowPosition As Integer) As GridEXRow
            Return New GridEXRow(Me, rowPosition)
        End Function

        Public ReadOnly Property SelectedItems As GridEXSelectedItemCollection

        Public Sub MoveFirst()
            If RowCount > 0 Then MoveToRowIndex(0)
        End Sub

        Public Sub MoveLast()
            If RowCount > 0 Then MoveToRowIndex(RowCount - 1)
        End Sub

        Public Sub MoveTo(ByVal row As GridEXRow)
            If row IsNot Nothing Then MoveToRowIndex(row.RowIndex)
        End Sub

        ''' <summary>Makes the row at that position current and selected, and brings it into view.</summary>
        Public Sub MoveToRowIndex(ByVal rowPosition As Integer)
            If rowPosition < 0 OrElse rowPosition >= RowCount Then Exit Sub
            Dim firstCol As DataGridViewColumn = MyBase.Columns.Cast(Of DataGridViewColumn)().FirstOrDefault(Function(c) c.Visible)
            If firstCol Is Nothing Then Exit Sub
            CurrentCell = Rows(rowPosition).Cells(firstCol.Index)
            ClearSelection()
            Rows(rowPosition).Selected = True
        End Sub

        ''' <summary>
        ''' Moves to the first row (from startRow, -1 for the first/last, going by direction 1 or -1) whose cell of
        ''' column fits value; True when one was found.
        ''' </summary>
        Public Function Find(ByVal column As GridEXColumn, ByVal conditionOperator As ConditionOperator, ByVal value As Object, ByVal startRow As Integer, ByVal direction As Integer) As Boolean
            ' conditionOperator is ignored in this stub, which always tests equality through
            ' ValuesEqual; Janus applies the operator it is given.
            If column Is Nothing OrElse RowCount = 0 Then Return False
            Dim stepBy As Integer = If(direction < 0, -1, 1)
            Dim i As Integer = startRow
            If i < 0 Then i = If(stepBy > 0, 0, RowCount - 1)
            While i >= 0 AndAlso i < RowCount
                If ValuesEqual(GetRow(i).Cells(column.Key).Value, value) Then
                    MoveToRowIndex(i)
                    Return True
                End If
                i += stepBy
            End While
            Return False
        End Function

        Private Shared Function ValuesEqual(ByVal a As Object, ByVal b As Object) As Boolean
            If a Is Nothing OrElse IsDBNull(a) OrElse b Is Nothing OrElse IsDBNull(b) Then
                Return (a Is Nothing OrElse IsDBNull(a)) AndAlso (b Is Nothing OrElse IsDBNull(b))
            End If
            If IsNumeric(a) AndAlso IsNumeric(b) Then Return CDec(a) = CDec(b)
            Return String.Equals(a.ToString(), b.ToString())
        End Function
#End Region

#Region "Events"
        Protected Overrides Sub OnCellDoubleClick(ByVal e As DataGridViewCellEventArgs)
            MyBase.OnCellDoubleClick(e)
            If e.RowIndex >= 0 Then RaiseEvent RowDoubleClick(Me, New RowActionEventArgs(GetRow(e.RowIndex)))
        End Sub

        ''' <summary>A ticked selector box counts at once, not only when the cell is left.</summary>
        Protected Overrides Sub OnCurrentCellDirtyStateChanged(ByVal e As EventArgs)
            MyBase.OnCurrentCellDirtyStateChanged(e)
            If IsCurrentCellDirty AndAlso TypeOf CurrentCell Is DataGridViewCheckBoxCell Then CommitEdit(DataGridViewDataErrorContexts.Commit)
        End Sub

        Protected Overrides Sub OnCellContentClick(ByVal e As DataGridViewCellEventArgs)
            MyBase.OnCellContentClick(e)
            If e.RowIndex < 0 OrElse e.ColumnIndex < 0 Then Exit Sub
            Dim col As GridEXColumn = rootTable_.Columns(MyBase.Columns(e.ColumnIndex).Name)
            If col IsNot Nothing AndAlso col.ButtonStyle = ButtonStyle.EllipsisButton Then
                MoveToRowIndex(e.RowIndex)
                RaiseEvent ColumnButtonClick(Me, New ColumnActionEventArgs(col))
            End If
        End Sub

        ''' <summary>A button shows its column's text; the text is not the cell's value (the cell holds no data).</summary>
        Protected Overrides Sub OnCellFormatting(ByVal e As DataGridViewCellFormattingEventArgs)
            MyBase.OnCellFormatting(e)
            Dim bc As DataGridViewButtonColumn = If(e.ColumnIndex >= 0, TryCast(MyBase.Columns(e.ColumnIndex), DataGridViewButtonColumn), Nothing)
            If bc IsNot Nothing AndAlso e.RowIndex >= 0 AndAlso e.Value Is Nothing Then e.Value = bc.Text
        End Sub
#End Region

#Region "Designer settings"
        Public Shadows Property SelectionMode As Global.Janus.Windows.GridEX.SelectionMode
            Get
                Return selectionMode_
            End Get
            Set(ByVal value As Global.Janus.Windows.GridEX.SelectionMode)
                selectionMode_ = value
                MyBase.MultiSelect = (value = Global.Janus.Windows.GridEX.SelectionMode.MultipleSelection)
            End Set
        End Property

        Public Property AllowEdit As InheritableBoolean
            Get
                Return allowEdit_
            End Get
            Set(ByVal value As InheritableBoolean)
                allowEdit_ = value
                For Each gc As DataGridViewColumn In MyBase.Columns
                    If TypeOf gc Is DataGridViewTextBoxColumn Then gc.ReadOnly = (value = InheritableBoolean.False)
                Next
            End Set
        End Property

        Public Property RowHeaders As InheritableBoolean
            Get
                Return rowHeaders_
            End Get
            Set(ByVal value As InheritableBoolean)
                rowHeaders_ = value
                RowHeadersVisible = (value <> InheritableBoolean.False)
            End Set
        End Property

        ''' <summary>
        ''' From here on the settings are only stored in this stub and change nothing the grid shows
        ''' or allows, unlike Janus, where they shape its look and behaviour (the group-by box, the
        ''' total row, grid lines, tooltips, tab key).
        ''' </summary>
        Public Property GroupByBoxVisible As Boolean = True
        Public Property TotalRow As InheritableBoolean = InheritableBoolean.Default
        Public Property TotalRowFormatStyle As GridEXFormatStyle
        Public Property TotalRowPosition As Global.Janus.Windows.GridEX.TotalRowPosition
        Public Property BuiltInTextsData As String = ""
        Public Property AllowColumnDrag As Boolean = True
        Public Property AllowRemoveColumns As InheritableBoolean = InheritableBoolean.Default
        Public Property AutomaticSort As Boolean = True
        Public Property CellToolTip As Global.Janus.Windows.GridEX.CellToolTip
        Public Property GridLineStyle As Global.Janus.Windows.GridEX.GridLineStyle
        Public Property GridLines As Global.Janus.Windows.GridEX.GridLines
        Public Property GroupMode As Global.Janus.Windows.GridEX.GroupMode
        Public Property GroupTotals As Global.Janus.Windows.GridEX.GroupTotals
        Public Property HideColumnsWhenGrouped As InheritableBoolean = InheritableBoolean.Default
        Public Property HideSelection As Global.Janus.Windows.GridEX.HideSelection
        Public Property RecordNavigator As Boolean
        Public Property RowHeaderContent As Global.Janus.Windows.GridEX.RowHeaderContent
        Public Property TabKeyBehavior As Global.Janus.Windows.GridEX.TabKeyBehavior
        Public Property VisualStyle As Global.Janus.Windows.GridEX.VisualStyle
        Public Property Office2007ColorScheme As Global.Janus.Windows.GridEX.Office2007ColorScheme
#End Region

    End Class

End Namespace
