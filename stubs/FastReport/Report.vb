' Stands in for FastReport .NET's FastReport.Report: keeps the data registered with it and a template (.frx, XML),
' loads and saves the template, and shows the registered data laid out by the template's bands in a preview window.
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Xml.Linq

Namespace FastReport

    Public Class Report

        Private ReadOnly m_Data As New List(Of KeyValuePair(Of String, DataTable))
        Private m_Template As XDocument = NewTemplate()
        Private Shared ReadOnly Expression As New Regex("\[([^\[\]]+)\]")

#Region " Data "
        ''' <summary>Registers data under name: a DataTable or DataView, or each table of a DataSet under its own
        ''' name. Anything else is no data for the stand-in and is left out.</summary>
        Public Sub RegisterData(ByVal data As Object, ByVal name As String)
            If TypeOf data Is DataSet Then
                For Each table As DataTable In DirectCast(data, DataSet).Tables
                    AddData(table.TableName, table)
                Next
            ElseIf TypeOf data Is DataView Then
                AddData(name, DirectCast(data, DataView).ToTable())
            ElseIf TypeOf data Is DataTable Then
                AddData(name, DirectCast(data, DataTable))
            End If
        End Sub

        Private Sub AddData(ByVal name As String, ByVal table As DataTable)
            m_Data.RemoveAll(Function(d) String.Equals(d.Key, name, StringComparison.OrdinalIgnoreCase))
            m_Data.Add(New KeyValuePair(Of String, DataTable)(name, table))
        End Sub

        Private Function FindData(ByVal name As String) As DataTable
            For Each d In m_Data
                If String.Equals(d.Key, name, StringComparison.OrdinalIgnoreCase) Then Return d.Value
            Next
            Return Nothing
        End Function
#End Region

#Region " Template "
        ''' <summary>Loads a template; an empty stream gives an empty report, a file that is not a report throws.</summary>
        Public Sub Load(ByVal stream As Stream)
            Dim ms As New MemoryStream
            stream.CopyTo(ms)
            If ms.Length = 0 Then
                m_Template = NewTemplate()
                Exit Sub
            End If
            ms.Position = 0
            m_Template = CheckTemplate(XDocument.Load(ms))
        End Sub

        Public Sub LoadFromString(ByVal xml As String)
            If String.IsNullOrWhiteSpace(xml) Then
                m_Template = NewTemplate()
            Else
                m_Template = CheckTemplate(XDocument.Parse(xml))
            End If
        End Sub

        Public Sub Save(ByVal stream As Stream)
            Dim bytes As Byte() = Encoding.UTF8.GetBytes(SaveToString())
            stream.Write(bytes, 0, bytes.Length)
        End Sub

        Public Function SaveToString() As String
            Return "<?xml version=""1.0"" encoding=""utf-8""?>" & vbCrLf & m_Template.Root.ToString()
        End Function

        Private Shared Function NewTemplate() As XDocument
            Return New XDocument(New XElement("Report", New XElement("ReportPage", New XAttribute("Name", "Page1"))))
        End Function

        Private Shared Function CheckTemplate(ByVal doc As XDocument) As XDocument
            If doc.Root Is Nothing OrElse doc.Root.Name.LocalName <> "Report" Then
                Throw New InvalidDataException("The file is not a report template (.frx).")
            End If
            Return doc
        End Function
#End Region

#Region " Preview "
        ''' <summary>Shows the report in a preview window; modal waits until it is closed.</summary>
        Public Sub Show(Optional ByVal modal As Boolean = True)
            Dim frm As New PreviewForm(If(m_Template.Root.Attribute("ReportInfo.Name")?.Value, ""), Prepare())
            If modal Then
                frm.ShowDialog()
                frm.Dispose()
            Else
                frm.Show()
            End If
        End Sub

        ''' <summary>The parts of the preview in the template's order: a String for each text object of a band (its
        ''' [Source.Column] expressions filled from the first row of that source), a PreviewTable for each data band
        ''' (the columns its text objects name, or all). With no data band, each registered table is shown whole.</summary>
        Friend Function Prepare() As List(Of Object)
            Dim parts As New List(Of Object)
            Dim anyDataBand As Boolean = False
            For Each page As XElement In m_Template.Root.Elements("ReportPage")
                For Each band As XElement In page.Descendants().Where(Function(x) x.Name.LocalName.EndsWith("Band"))
                    If band.Name.LocalName = "DataBand" Then
                        anyDataBand = True
                        Dim source As String = If(band.Attribute("DataSource")?.Value, "")
                        Dim table As DataTable = FindData(source)
                        If table Is Nothing Then
                            parts.Add("[" & source & "]: no data registered")
                        Else
                            parts.Add(New PreviewTable(source, SelectColumns(table, source, band)))
                        End If
                    ElseIf band.Parent IsNot Nothing AndAlso band.Parent.Name.LocalName <> "DataBand" Then
                        ' The header and footer bands of a data band are shown by its table's column headers.
                        For Each text As XElement In band.Elements("TextObject")
                            parts.Add(Expand(If(text.Attribute("Text")?.Value, "")))
                        Next
                    End If
                Next
            Next
            If Not anyDataBand Then
                For Each d In m_Data
                    parts.Add(New PreviewTable(d.Key, d.Value))
                Next
            End If
            Return parts
        End Function

        Private Function SelectColumns(ByVal table As DataTable, ByVal source As String, ByVal band As XElement) As DataTable
            Dim columns As New List(Of String)
            For Each text As XElement In band.Elements("TextObject")
                For Each m As Match In Expression.Matches(If(text.Attribute("Text")?.Value, ""))
                    Dim parts As String() = m.Groups(1).Value.Split("."c)
                    If parts.Length = 2 AndAlso String.Equals(parts(0), source, StringComparison.OrdinalIgnoreCase) _
                       AndAlso table.Columns.Contains(parts(1)) AndAlso Not columns.Contains(parts(1)) Then columns.Add(table.Columns(parts(1)).ColumnName)
                Next
            Next
            If columns.Count = 0 Then Return table
            Return table.DefaultView.ToTable(False, columns.ToArray())
        End Function

        Private Function Expand(ByVal text As String) As String
            Return Expression.Replace(text, Function(m As Match)
                                                Dim parts As String() = m.Groups(1).Value.Split("."c)
                                                If parts.Length <> 2 Then Return m.Value
                                                Dim table As DataTable = FindData(parts(0))
                                                If table Is Nothing OrElse Not table.Columns.Contains(parts(1)) Then Return m.Value
                                                If table.Rows.Count = 0 Then Return ""
                                                Return Convert.ToString(table.Rows(0)(parts(1)))
                                            End Function)
        End Function
#End Region

    End Class

    ''' <summary>A table of the preview and the name of its data source.</summary>
    Friend Class PreviewTable
        Public ReadOnly Caption As String
        Public ReadOnly Table As DataTable
        Public Sub New(ByVal caption As String, ByVal table As DataTable)
            Me.Caption = caption
            Me.Table = table
        End Sub
    End Class

End Namespace
