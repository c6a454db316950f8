' Stand-in for Microsoft.Office.Interop.Excel (Microsoft Excel, a host program that is not to be had
' here): only the members ERP_Common (004) calls. A workbook is held in memory; Workbooks.Open reads
' the cells of an .xlsx file and Save writes the changed text cells back into it; Visible shows the
' first sheet in a plain window.
Imports System.IO
Imports System.IO.Compression
Imports System.Xml.Linq

Namespace Global.Microsoft.Office.Interop.Excel

    Public Class Application
        Private ReadOnly Workbooks_ As Workbooks
        Private Form_ As Form = Nothing

        Public Sub New()
            Workbooks_ = New Workbooks(Me)
        End Sub

        Public ReadOnly Property Workbooks() As Workbooks
            Get
                Return Workbooks_
            End Get
        End Property

        ''' <summary>
        ''' DisplayAlerts and UserControl only hold their values here, since nothing reads them and
        ''' no prompt is ever shown or held back. In Excel, DisplayAlerts decides whether it asks
        ''' before closing or overwriting.
        ''' </summary>
        Public Property DisplayAlerts() As Boolean = True
        Public Property UserControl() As Boolean = False

        Private Visible_ As Boolean = False
        ''' <summary>
        ''' True shows the first sheet of the last workbook in a window, as Excel would show it.
        ''' </summary>
        Public Property Visible() As Boolean
            Get
                Return Visible_
            End Get
            Set(ByVal value As Boolean)
                Visible_ = value
                If value AndAlso Workbooks_.Count > 0 Then
                    ShowSheet(Workbooks_.Last.Worksheets(1))
                ElseIf Not value AndAlso Form_ IsNot Nothing Then
                    Form_.Close()
                    Form_ = Nothing
                End If
            End Set
        End Property

        Public Sub Quit()
            Visible = False
            ' Quit drops every workbook without saving and without asking, whatever DisplayAlerts
            ' holds. Excel would ask about unsaved workbooks while alerts are on.
            Workbooks_.Clear()
        End Sub

        Private Sub ShowSheet(ByVal Sheet_ As Worksheet)
            Dim Grid As New DataGridView With {.Dock = DockStyle.Fill, .ReadOnly = True, .AllowUserToAddRows = False}
            Dim MaxRow As Integer = Sheet_.MaxRow, MaxCol As Integer = Sheet_.MaxColumn
            For c As Integer = 1 To MaxCol
                Grid.Columns.Add(ColumnName(c), ColumnName(c))
            Next
            For r As Integer = 1 To MaxRow
                Dim Values(MaxCol - 1) As Object
                For c As Integer = 1 To MaxCol
                    Values(c - 1) = Sheet_.GetCell(r, c)
                Next
                Grid.Rows.Add(Values)
                Grid.Rows(r - 1).HeaderCell.Value = r.ToString
            Next
            Form_ = New Form With {.Text = "Excel - " & Sheet_.Name, .Width = 800, .Height = 500}
            Form_.Controls.Add(Grid)
            Form_.Show()
        End Sub

        Friend Shared Function ColumnName(ByVal Col_ As Integer) As String
            Dim Name As String = ""
            While Col_ > 0
                Dim m As Integer = (Col_ - 1) Mod 26
                Name = ChrW(AscW("A"c) + m) & Name
                Col_ = (Col_ - m - 1) \ 26
            End While
            Return Name
        End Function
    End Class

    Public Class ApplicationClass
        Inherits Application
    End Class

    Public Class Workbooks
        Private ReadOnly App_ As Application
        Private ReadOnly List_ As New List(Of Workbook)

        Friend Sub New(ByVal App As Application)
            App_ = App
        End Sub

        Public ReadOnly Property Count() As Integer
            Get
                Return List_.Count
            End Get
        End Property

        Friend ReadOnly Property Last() As Workbook
            Get
                Return List_(List_.Count - 1)
            End Get
        End Property

        Friend Sub Remove(ByVal Book As Workbook)
            List_.Remove(Book)
        End Sub

        Friend Sub Clear()
            List_.Clear()
        End Sub

        ''' <summary>
        ''' The Template argument is ignored, so the new workbook always has one empty sheet named
        ''' Sheet1. Excel would base it on the given template file or sheet type.
        ''' </summary>
        Public Function Add(Optional ByVal Template As Object = Nothing) As Workbook
            Dim Book As New Workbook(Me, "")
            Book.Worksheets.AddSheet("Sheet1", Nothing, Nothing)
            List_.Add(Book)
            Return Book
        End Function

        ''' <summary>
        ''' Reads every sheet's cells from an .xlsx file (shared, inline and plain values).
        ''' </summary>
        Public Function Open(ByVal Filename As String) As Workbook
            Dim Book As New Workbook(Me, Filename)
            Using Zip As New ZipArchive(File.OpenRead(Filename), ZipArchiveMode.Read)
                Dim Shared_ As New List(Of String)
                Dim SharedEntry As ZipArchiveEntry = Zip.GetEntry("xl/sharedStrings.xml")
                If SharedEntry IsNot Nothing Then
                    For Each si As XElement In ReadXml(SharedEntry).Root.Elements(Xlsx.Main + "si")
                        Shared_.Add(String.Concat(si.Descendants(Xlsx.Main + "t").Select(Function(t) t.Value)))
                    Next
                End If
                Dim Targets As New Dictionary(Of String, String)
                For Each Rel As XElement In ReadXml(Zip.GetEntry("xl/_rels/workbook.xml.rels")).Root.Elements()
                    Dim Target As String = Rel.Attribute("Target").Value
                    Targets(Rel.Attribute("Id").Value) = If(Target.StartsWith("/"), Target.Substring(1), "xl/" & Target)
                Next
                For Each SheetEl As XElement In ReadXml(Zip.GetEntry("xl/workbook.xml")).Root.Descendants(Xlsx.Main + "sheet")
                    Dim PartName As String = Targets(SheetEl.Attribute(Xlsx.Rel + "id").Value)
                    Book.Worksheets.AddSheet(SheetEl.Attribute("name").Value, PartName, ReadXml(Zip.GetEntry(PartName))).Load(Shared_)
                Next
            End Using
            List_.Add(Book)
            Return Book
        End Function

        Private Shared Function ReadXml(ByVal Entry As ZipArchiveEntry) As XDocument
            Using s As Stream = Entry.Open()
                Return XDocument.Load(s)
            End Using
        End Function
    End Class

    Friend Class Xlsx
        Public Shared ReadOnly Main As XNamespace = "http://schemas.openxmlformats.org/spreadsheetml/2006/main"
        Public Shared ReadOnly Rel As XNamespace = "http://schemas.openxmlformats.org/officeDocument/2006/relationships"
    End Class

    Public Class Workbook
        Private ReadOnly Owner_ As Workbooks
        Private ReadOnly FileName_ As String
        Private ReadOnly Sheets_ As New Sheets

        Friend Sub New(ByVal Owner As Workbooks, ByVal FileName As String)
            Owner_ = Owner
            FileName_ = FileName
        End Sub

        Public ReadOnly Property Worksheets() As Sheets
            Get
                Return Sheets_
            End Get
        End Property

        Public ReadOnly Property Sheets() As Sheets
            Get
                Return Sheets_
            End Get
        End Property

        ''' <summary>
        ''' Writes the changed cells back into the file the workbook was opened from.
        ''' </summary>
        Public Sub Save()
            If FileName_ = "" Then Throw New InvalidOperationException("This workbook has no file: it was made by Workbooks.Add.")
            Using Zip As New ZipArchive(File.Open(FileName_, FileMode.Open, FileAccess.ReadWrite), ZipArchiveMode.Update)
                For Each Sheet_ As Worksheet In Sheets_
                    If Sheet_.WriteChanges() Then
                        Zip.GetEntry(Sheet_.PartName).Delete()
                        Using s As Stream = Zip.CreateEntry(Sheet_.PartName).Open()
                            Sheet_.Xml.Save(s, SaveOptions.DisableFormatting)
                        End Using
                    End If
                Next
            End Using
        End Sub

        Public Sub Close(Optional ByVal SaveChanges As Object = Nothing)
            ' With SaveChanges left out, the workbook closes without saving and without a prompt.
            ' Excel would ask when it has unsaved changes and alerts are on.
            If SaveChanges IsNot Nothing AndAlso CBool(SaveChanges) Then Save()
            Owner_.Remove(Me)
        End Sub
    End Class

    Public Class Sheets
        Implements IEnumerable(Of Worksheet)
        Private ReadOnly List_ As New List(Of Worksheet)

        ''' <summary>
        ''' A sheet by its position (from 1) or by its name.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal Index As Object) As Worksheet
            Get
                If TypeOf Index Is String Then
                    Return List_.First(Function(w) String.Equals(w.Name, CStr(Index), StringComparison.OrdinalIgnoreCase))
                End If
                Return List_(CInt(Index) - 1)
            End Get
        End Property

        Public ReadOnly Property Count() As Integer
            Get
                Return List_.Count
            End Get
        End Property

        Friend Function AddSheet(ByVal Name As String, ByVal PartName As String, ByVal Xml As XDocument) As Worksheet
            Dim Sheet_ As New Worksheet(Name, PartName, Xml)
            List_.Add(Sheet_)
            Return Sheet_
        End Function

        Public Function GetEnumerator() As IEnumerator(Of Worksheet) Implements IEnumerable(Of Worksheet).GetEnumerator
            Return List_.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return List_.GetEnumerator()
        End Function
    End Class

    Public Class Worksheet
        Private Class Cell
            Public Value As Object
            Public Element As XElement
            Public Changed As Boolean
        End Class

        Private ReadOnly Cells_ As New Dictionary(Of Long, Cell)
        Friend ReadOnly PartName As String
        Friend ReadOnly Xml As XDocument

        Friend Sub New(ByVal Name As String, ByVal PartName As String, ByVal Xml As XDocument)
            Me.Name = Name
            Me.PartName = PartName
            Me.Xml = Xml
        End Sub

        Public Property Name() As String

        ''' <summary>
        ''' A cell ("B3"), a block ("A1:C4") or the block between two cells ("A1", "AZ3000").
        ''' </summary>
        Public ReadOnly Property Range(ByVal Cell1 As Object, Optional ByVal Cell2 As Object = Nothing) As Range
            Get
                Dim Parts() As String = CStr(Cell1).Split(":"c)
                Dim First As Integer() = ParseAddress(Parts(0))
                Dim Last As Integer() = ParseAddress(If(Cell2 IsNot Nothing, CStr(Cell2), Parts(Parts.Length - 1)))
                Return New Range(Me, Math.Min(First(0), Last(0)), Math.Min(First(1), Last(1)), Math.Max(First(0), Last(0)), Math.Max(First(1), Last(1)))
            End Get
        End Property

        Private Shared Function ParseAddress(ByVal Address As String) As Integer()
            Dim Col As Integer = 0, p As Integer = 0
            Address = Address.Replace("$", "").Trim.ToUpperInvariant
            While p < Address.Length AndAlso Char.IsLetter(Address(p))
                Col = Col * 26 + (AscW(Address(p)) - AscW("A"c) + 1)
                p += 1
            End While
            If Col = 0 OrElse p = Address.Length Then Throw New ArgumentException("Not a cell address: " & Address)
            Return {Integer.Parse(Address.Substring(p)), Col}
        End Function

        Private Shared Function Key(ByVal Row As Integer, ByVal Col As Integer) As Long
            Return (CLng(Row) << 20) Or Col
        End Function

        Friend Function GetCell(ByVal Row As Integer, ByVal Col As Integer) As Object
            Dim c As Cell = Nothing
            Return If(Cells_.TryGetValue(Key(Row, Col), c), c.Value, Nothing)
        End Function

        Friend Sub SetCell(ByVal Row As Integer, ByVal Col As Integer, ByVal Value As Object)
            Dim c As Cell = Nothing
            If Not Cells_.TryGetValue(Key(Row, Col), c) Then
                c = New Cell
                Cells_(Key(Row, Col)) = c
            End If
            c.Value = Value
            c.Changed = True
        End Sub

        ''' <summary>
        ''' Replaces What inside the text of every cell of the block (not case-sensitive, as Excel's
        ''' default); True when a cell changed.
        ''' </summary>
        Friend Function ReplaceIn(ByVal R As Range, ByVal What As String, ByVal Replacement As String) As Boolean
            Dim Found As Boolean = False
            If What = "" Then Return False
            For Each Entry As KeyValuePair(Of Long, Cell) In Cells_.ToList
                Dim Row As Integer = CInt(Entry.Key >> 20), Col As Integer = CInt(Entry.Key And &HFFFFF)
                If Row < R.Row1 OrElse Row > R.Row2 OrElse Col < R.Col1 OrElse Col > R.Col2 OrElse Entry.Value.Value Is Nothing Then Continue For
                Dim Text As String = Convert.ToString(Entry.Value.Value, Globalization.CultureInfo.InvariantCulture)
                Dim p As Integer = Text.IndexOf(What, StringComparison.OrdinalIgnoreCase)
                If p < 0 Then Continue For
                While p >= 0
                    Text = Text.Substring(0, p) & Replacement & Text.Substring(p + What.Length)
                    p = Text.IndexOf(What, p + Replacement.Length, StringComparison.OrdinalIgnoreCase)
                End While
                SetCell(Row, Col, Text)
                Found = True
            Next
            Return Found
        End Function

        Friend ReadOnly Property MaxRow() As Integer
            Get
                Return If(Cells_.Count = 0, 0, Cells_.Keys.Max(Function(k) CInt(k >> 20)))
            End Get
        End Property

        Friend ReadOnly Property MaxColumn() As Integer
            Get
                Return If(Cells_.Count = 0, 0, Cells_.Keys.Max(Function(k) CInt(k And &HFFFFF)))
            End Get
        End Property

        ''' <summary>
        ''' Reads the cells of the sheet's XML part.
        ''' </summary>
        Friend Sub Load(ByVal SharedStrings As List(Of String))
            For Each El As XElement In Xml.Descendants(Xlsx.Main + "c")
                Dim Address As Integer() = ParseAddress(El.Attribute("r").Value)
                Dim Kind As String = If(El.Attribute("t") Is Nothing, "n", El.Attribute("t").Value)
                Dim V As XElement = El.Element(Xlsx.Main + "v")
                Dim Value As Object = Nothing
                Select Case Kind
                    Case "s"
                        If V IsNot Nothing Then Value = SharedStrings(Integer.Parse(V.Value))
                    Case "inlineStr"
                        Value = String.Concat(El.Descendants(Xlsx.Main + "t").Select(Function(t) t.Value))
                    Case "n"
                        ' Dates stay the serial Double here, as Value2 gives them, whereas Excel's
                        ' Value turns a date-formatted cell into a Date.
                        If V IsNot Nothing Then Value = Double.Parse(V.Value, Globalization.CultureInfo.InvariantCulture)
                    Case Else
                        ' Boolean cells (t="b") give the text "1" or "0", and error cells give
                        ' their error text. Excel gives a Boolean or an error code.
                        If V IsNot Nothing Then Value = V.Value
                End Select
                Cells_(Key(Address(0), Address(1))) = New Cell With {.Value = Value, .Element = El}
            Next
        End Sub

        ''' <summary>
        ''' Puts each changed cell into the XML part as an inline string; False when nothing changed.
        ''' </summary>
        Friend Function WriteChanges() As Boolean
            Dim Any As Boolean = False
            For Each c As Cell In Cells_.Values
                ' A cell with no element in the sheet part, such as one first set by Value or
                ' Replace at an empty position, is skipped, so Save leaves it out of the file.
                ' Excel saves every cell.
                If Not c.Changed OrElse c.Element Is Nothing Then Continue For
                c.Element.Elements().Remove()
                c.Element.SetAttributeValue("t", "inlineStr")
                c.Element.Add(New XElement(Xlsx.Main + "is", New XElement(Xlsx.Main + "t", New XAttribute(XNamespace.Xml + "space", "preserve"), Convert.ToString(c.Value))))
                c.Changed = False
                Any = True
            Next
            Return Any
        End Function
    End Class

    Public Class Range
        Private ReadOnly Sheet_ As Worksheet
        Friend ReadOnly Row1 As Integer, Col1 As Integer, Row2 As Integer, Col2 As Integer

        Friend Sub New(ByVal Sheet As Worksheet, ByVal Row1 As Integer, ByVal Col1 As Integer, ByVal Row2 As Integer, ByVal Col2 As Integer)
            Sheet_ = Sheet
            Me.Row1 = Row1 : Me.Col1 = Col1 : Me.Row2 = Row2 : Me.Col2 = Col2
        End Sub

        ''' <summary>
        ''' The block of RowSize x ColumnSize cells from this block's first cell; sizes below 1 are
        ''' refused, as in Excel.
        ''' </summary>
        Public ReadOnly Property Resize(ByVal RowSize As Object, Optional ByVal ColumnSize As Object = Nothing) As Range
            Get
                Dim Rows As Integer = CInt(RowSize)
                Dim Cols As Integer = If(ColumnSize Is Nothing, Col2 - Col1 + 1, CInt(ColumnSize))
                If Rows < 1 OrElse Cols < 1 Then Throw New ArgumentException("Resize: the size must be at least one cell.")
                Return New Range(Sheet_, Row1, Col1, Row1 + Rows - 1, Col1 + Cols - 1)
            End Get
        End Property

        ''' <summary>
        ''' A single cell's value, or the block as a 2-D array (from 1). Setting a 2-D array fills
        ''' the block from its first element; elements outside the block are left out.
        ''' </summary>
        Public Property Value(Optional ByVal RangeValueDataType As Object = Nothing) As Object
            Get
                If Row1 = Row2 AndAlso Col1 = Col2 Then Return Sheet_.GetCell(Row1, Col1)
                Dim Arr(,) As Object = CType(Array.CreateInstance(GetType(Object), {Row2 - Row1 + 1, Col2 - Col1 + 1}, {1, 1}), Object(,))
                For r As Integer = Row1 To Row2
                    For c As Integer = Col1 To Col2
                        Arr(r - Row1 + 1, c - Col1 + 1) = Sheet_.GetCell(r, c)
                    Next
                Next
                Return Arr
            End Get
            Set(ByVal value As Object)
                Dim Arr As Array = TryCast(value, Array)
                If Arr IsNot Nothing AndAlso Arr.Rank = 2 Then
                    ' An array smaller than the block leaves the remaining cells as they were.
                    ' Excel fills them with #N/A.
                    For i As Integer = 0 To Math.Min(Arr.GetLength(0), Row2 - Row1 + 1) - 1
                        For j As Integer = 0 To Math.Min(Arr.GetLength(1), Col2 - Col1 + 1) - 1
                            Sheet_.SetCell(Row1 + i, Col1 + j, Arr.GetValue(Arr.GetLowerBound(0) + i, Arr.GetLowerBound(1) + j))
                        Next
                    Next
                Else
                    ' A one-dimensional array is stored whole in every cell of the block. Excel
                    ' instead spreads its elements across a row.
                    For r As Integer = Row1 To Row2
                        For c As Integer = Col1 To Col2
                            Sheet_.SetCell(r, c, value)
                        Next
                    Next
                End If
            End Set
        End Property

        Public Function Replace(ByVal What As Object, ByVal Replacement As Object) As Boolean
            Return Sheet_.ReplaceIn(Me, CStr(What), CStr(Replacement))
        End Function
    End Class

End Namespace
