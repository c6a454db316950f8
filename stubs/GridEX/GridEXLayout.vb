' Stands in for Janus GridEX: GridEXLayout (a designed layout kept as its LayoutString) and GridEXFormatStyle.
Namespace Janus.Windows.GridEX

    Public Class GridEXLayout

        Public Property LayoutString As String = ""

#Region "Columns of the layout"
        ''' <summary>
        ''' The columns the layout string designs (RootTable/Columns/*: Key or ID, Caption, DataMember, Visible, Width,
        ''' FormatString, ActAsSelector). A layout without columns, or one that cannot be read, designs none.
        ''' </summary>
        Friend Function ReadColumns() As List(Of GridEXColumn)
            Dim list As New List(Of GridEXColumn)
            Try
                If String.IsNullOrEmpty(LayoutString) Then Return list
                Dim root As XElement = XElement.Parse(LayoutString)
                Dim table As XElement = root.Element("RootTable")
                If table Is Nothing OrElse table.Element("Columns") Is Nothing Then Return list
                For Each el As XElement In table.Element("Columns").Elements()
                    Dim col As New GridEXColumn
                    col.Key = If(CStr(el.Element("Key")), CStr(el.Attribute("ID")))
                    col.Caption = If(CStr(el.Element("Caption")), "")
                    col.DataMember = If(CStr(el.Element("DataMember")), "")
                    col.FormatString = If(CStr(el.Element("FormatString")), "")
                    If el.Element("Visible") IsNot Nothing Then col.Visible = CBool(el.Element("Visible").Value)
                    If el.Element("Width") IsNot Nothing Then col.Width = CInt(el.Element("Width").Value)
                    If el.Element("ActAsSelector") IsNot Nothing Then col.ActAsSelector = CBool(el.Element("ActAsSelector").Value)
                    list.Add(col)
                Next
            Catch ex As Exception
                list.Clear()
            End Try
            Return list
        End Function
#End Region

    End Class

    Public Class GridEXFormatStyle
        Public Property BackColor As Color = Color.Empty
        Public Property Font As Font
        Public Property FontBold As TriState = TriState.Empty
    End Class

End Namespace
