' Stand-in for Microsoft.Office.Interop.Word (Microsoft Word, a host program that is not to be had
' here): only the members ERP_Common (004) calls. Documents.Open reads a .docx file's main text,
' headers and footers; Find with Replacement changes the text inside each paragraph; closing the
' document (or Quit with wdSaveChanges) writes the changed parts back into the file.
Imports System.IO
Imports System.IO.Compression
Imports System.Xml.Linq

Namespace Global.Microsoft.Office.Interop.Word

#Region " Enums "
    Public Enum WdFindWrap
        wdFindStop = 0
        wdFindContinue = 1
        wdFindAsk = 2
    End Enum

    Public Enum WdReplace
        wdReplaceNone = 0
        wdReplaceOne = 1
        wdReplaceAll = 2
    End Enum

    Public Enum WdHeaderFooterIndex
        wdHeaderFooterPrimary = 1
        wdHeaderFooterFirstPage = 2
        wdHeaderFooterEvenPages = 3
    End Enum

    Public Enum WdStoryType
        wdMainTextStory = 1
        wdEvenPagesHeaderStory = 6
        wdPrimaryHeaderStory = 7
        wdEvenPagesFooterStory = 8
        wdPrimaryFooterStory = 9
        wdFirstPageHeaderStory = 10
        wdFirstPageFooterStory = 11
    End Enum
#End Region

    Public Class Application
        Private ReadOnly Documents_ As New Documents(Me)

        Public ReadOnly Property Documents() As Documents
            Get
                Return Documents_
            End Get
        End Property

        Public ReadOnly Property ActiveDocument() As Document
            Get
                If Documents_.Count = 0 Then Throw New InvalidOperationException("No document is open.")
                Return Documents_.Last
            End Get
        End Property

        ''' <summary>
        ''' The selection lies in the main text of the active document.
        ''' </summary>
        Public ReadOnly Property Selection() As Selection
            Get
                Return ActiveDocument.Selection
            End Get
        End Property

        ''' <summary>
        ''' Closes every open document; -1 (wdSaveChanges) saves them first.
        ''' </summary>
        Public Sub Quit(Optional ByVal SaveChanges As Object = Nothing)
            While Documents_.Count > 0
                ' Without an argument, 0 is passed on, so changed documents close unsaved and
                ' without a prompt, where Word would ask. Any non-zero value,
                ' wdPromptToSaveChanges (-2) too, saves without asking.
                Documents_.Last.Close(If(SaveChanges, 0))
            End While
        End Sub
    End Class

    Public Class Documents
        Private ReadOnly List_ As New List(Of Document)

        Friend Sub New(ByVal App As Application)
        End Sub

        Friend ReadOnly Property Count() As Integer
            Get
                Return List_.Count
            End Get
        End Property

        Friend ReadOnly Property Last() As Document
            Get
                Return List_(List_.Count - 1)
            End Get
        End Property

        Friend Sub Remove(ByVal Doc As Document)
            List_.Remove(Doc)
        End Sub

        Public Function Open(ByVal FileName As Object) As Document
            Dim Doc As New Document(Me, CStr(FileName))
            List_.Add(Doc)
            Return Doc
        End Function
    End Class

    ''' <summary>
    ''' One part of the package that holds text: the main text, a header or a footer.
    ''' </summary>
    Friend Class Story
        Public Shared ReadOnly W As XNamespace = "http://schemas.openxmlformats.org/wordprocessingml/2006/main"
        Public PartName As String
        Public Xml As XDocument
        Public StoryType As WdStoryType
        Public Changed As Boolean

        ''' <summary>
        ''' The text nodes of each paragraph, each node once (a paragraph inside a text box keeps
        ''' its own nodes).
        ''' </summary>
        Public Function Paragraphs() As List(Of List(Of XElement))
            Dim Result As New List(Of List(Of XElement))
            If Xml Is Nothing Then Return Result
            For Each p As XElement In Xml.Descendants(W + "p")
                Result.Add(p.Descendants(W + "t").Where(Function(t) t.Ancestors(W + "p").First() Is p).ToList)
            Next
            Return Result
        End Function

        Public Shared Function TextOf(ByVal Nodes As List(Of XElement)) As String
            Return String.Concat(Nodes.Select(Function(t) t.Value))
        End Function

        ''' <summary>
        ''' Puts Replacement in place of Length characters from Start of the paragraph's text, in
        ''' the node where the match starts; the matched characters in later nodes are removed.
        ''' </summary>
        Public Sub ReplaceAt(ByVal Nodes As List(Of XElement), ByVal Start As Integer, ByVal Length As Integer, ByVal Replacement As String)
            Dim Pos As Integer = 0, Done As Boolean = False
            Dim MatchEnd As Integer = Start + Length
            For Each t As XElement In Nodes
                Dim s As String = t.Value
                Dim a As Integer = Pos, b As Integer = Pos + s.Length
                Pos = b
                If b <= Start Then Continue For
                If a >= MatchEnd Then Exit For
                Dim CutFrom As Integer = Math.Max(a, Start) - a
                Dim CutTo As Integer = Math.Min(b, MatchEnd) - a
                t.Value = s.Substring(0, CutFrom) & If(Done, "", Replacement) & s.Substring(CutTo)
                t.SetAttributeValue(XNamespace.Xml + "space", "preserve")
                Done = True
            Next
            Changed = True
        End Sub
    End Class

    Public Class Document
        Private ReadOnly Owner_ As Documents
        Private ReadOnly FileName_ As String
        Private ReadOnly Stories_ As New List(Of Story)
        Private ReadOnly Sections_ As New Sections
        Private ReadOnly Main_ As Story
        Friend ReadOnly Selection As Selection

        Friend Sub New(ByVal Owner As Documents, ByVal FileName As String)
            Owner_ = Owner
            FileName_ = FileName
            Dim W As XNamespace = Story.W
            Dim R As XNamespace = "http://schemas.openxmlformats.org/officeDocument/2006/relationships"
            Using Zip As New ZipArchive(File.OpenRead(FileName), ZipArchiveMode.Read)
                If Zip.GetEntry("word/document.xml") Is Nothing Then Throw New NotSupportedException("Only .docx documents can be opened: " & FileName)
                Main_ = New Story With {.PartName = "word/document.xml", .Xml = ReadXml(Zip, "word/document.xml"), .StoryType = WdStoryType.wdMainTextStory}
                Stories_.Add(Main_)

                Dim Targets As New Dictionary(Of String, String)
                Dim RelsXml As XDocument = ReadXml(Zip, "word/_rels/document.xml.rels")
                If RelsXml IsNot Nothing Then
                    For Each Rel As XElement In RelsXml.Root.Elements()
                        Dim Target As String = Rel.Attribute("Target").Value
                        Targets(Rel.Attribute("Id").Value) = If(Target.StartsWith("/"), Target.Substring(1), "word/" & Target)
                    Next
                End If

                ' A section without a header or footer of a kind takes the previous section's.
                Dim Inherited As New Dictionary(Of String, Story)
                For Each SectPr As XElement In Main_.Xml.Descendants(W + "sectPr")
                    Dim Sec As New Section
                    For Each Ref As XElement In SectPr.Elements().Where(Function(e) e.Name = W + "headerReference" OrElse e.Name = W + "footerReference")
                        Dim IsHeader As Boolean = Ref.Name = W + "headerReference"
                        Dim Kind As String = If(Ref.Attribute(W + "type") Is Nothing, "default", Ref.Attribute(W + "type").Value)
                        Dim PartName As String = Targets(Ref.Attribute(R + "id").Value)
                        Dim Part As Story = Stories_.FirstOrDefault(Function(s) s.PartName = PartName)
                        If Part Is Nothing Then
                            Part = New Story With {.PartName = PartName, .Xml = ReadXml(Zip, PartName), .StoryType = StoryTypeOf(IsHeader, Kind)}
                            Stories_.Add(Part)
                        End If
                        Inherited(If(IsHeader, "h", "f") & Kind) = Part
                    Next
                    For Each Kind As String In {"default", "first", "even"}
                        Dim Index As WdHeaderFooterIndex = IndexOf(Kind)
                        Sec.Headers.Add(Index, New HeaderFooter(New Range(If(Inherited.ContainsKey("h" & Kind), Inherited("h" & Kind), New Story With {.StoryType = StoryTypeOf(True, Kind)}))))
                        Sec.Footers.Add(Index, New HeaderFooter(New Range(If(Inherited.ContainsKey("f" & Kind), Inherited("f" & Kind), New Story With {.StoryType = StoryTypeOf(False, Kind)}))))
                    Next
                    Sections_.Add(Sec)
                Next
            End Using
            Selection = New Selection(Main_)
        End Sub

        Private Shared Function ReadXml(ByVal Zip As ZipArchive, ByVal PartName As String) As XDocument
            Dim Entry As ZipArchiveEntry = Zip.GetEntry(PartName)
            If Entry Is Nothing Then Return Nothing
            Using s As Stream = Entry.Open()
                Return XDocument.Load(s, LoadOptions.PreserveWhitespace)
            End Using
        End Function

        Private Shared Function IndexOf(ByVal Kind As String) As WdHeaderFooterIndex
            Select Case Kind
                Case "first" : Return WdHeaderFooterIndex.wdHeaderFooterFirstPage
                Case "even" : Return WdHeaderFooterIndex.wdHeaderFooterEvenPages
                Case Else : Return WdHeaderFooterIndex.wdHeaderFooterPrimary
            End Select
        End Function

        Private Shared Function StoryTypeOf(ByVal IsHeader As Boolean, ByVal Kind As String) As WdStoryType
            Select Case Kind
                Case "first" : Return If(IsHeader, WdStoryType.wdFirstPageHeaderStory, WdStoryType.wdFirstPageFooterStory)
                Case "even" : Return If(IsHeader, WdStoryType.wdEvenPagesHeaderStory, WdStoryType.wdEvenPagesFooterStory)
                Case Else : Return If(IsHeader, WdStoryType.wdPrimaryHeaderStory, WdStoryType.wdPrimaryFooterStory)
            End Select
        End Function

        Public ReadOnly Property Sections() As Sections
            Get
                Return Sections_
            End Get
        End Property

        ''' <summary>
        ''' The main text, then each header and footer part once.
        ''' </summary>
        Public ReadOnly Property StoryRanges() As IEnumerable(Of Range)
            Get
                Return Stories_.Select(Function(s) New Range(s)).ToList
            End Get
        End Property

        ''' <summary>
        ''' Word asks whether to save a changed document (unless SaveChanges says); the stand-in
        ''' takes the answer Yes. 0 (wdDoNotSaveChanges) closes without saving.
        ''' </summary>
        Public Sub Close(Optional ByVal SaveChanges As Object = Nothing)
            If (SaveChanges Is Nothing OrElse CInt(SaveChanges) <> 0) AndAlso Stories_.Any(Function(s) s.Changed) Then Save()
            Owner_.Remove(Me)
        End Sub

        Private Sub Save()
            Using Zip As New ZipArchive(File.Open(FileName_, FileMode.Open, FileAccess.ReadWrite), ZipArchiveMode.Update)
                For Each s As Story In Stories_.Where(Function(x) x.Changed)
                    Zip.GetEntry(s.PartName).Delete()
                    Using Stream_ As Stream = Zip.CreateEntry(s.PartName).Open()
                        s.Xml.Save(Stream_, SaveOptions.DisableFormatting)
                    End Using
                    s.Changed = False
                Next
            End Using
        End Sub
    End Class

    Public Class Sections
        Implements IEnumerable(Of Section)
        Private ReadOnly List_ As New List(Of Section)

        Default Public ReadOnly Property Item(ByVal Index As Integer) As Section
            Get
                Return List_(Index - 1)
            End Get
        End Property

        Friend Sub Add(ByVal Sec As Section)
            List_.Add(Sec)
        End Sub

        Public Function GetEnumerator() As IEnumerator(Of Section) Implements IEnumerable(Of Section).GetEnumerator
            Return List_.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return List_.GetEnumerator()
        End Function
    End Class

    Public Class Section
        Public ReadOnly Property Headers() As New HeadersFooters
        Public ReadOnly Property Footers() As New HeadersFooters
    End Class

    Public Class HeadersFooters
        Implements IEnumerable(Of HeaderFooter)
        Private ReadOnly Items_ As New SortedDictionary(Of WdHeaderFooterIndex, HeaderFooter)

        Default Public ReadOnly Property Item(ByVal Index As WdHeaderFooterIndex) As HeaderFooter
            Get
                Return Items_(Index)
            End Get
        End Property

        Friend Sub Add(ByVal Index As WdHeaderFooterIndex, ByVal Item As HeaderFooter)
            Items_(Index) = Item
        End Sub

        Public Function GetEnumerator() As IEnumerator(Of HeaderFooter) Implements IEnumerable(Of HeaderFooter).GetEnumerator
            Return Items_.Values.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Items_.Values.GetEnumerator()
        End Function
    End Class

    Public Class HeaderFooter
        Private ReadOnly Range_ As Range

        Friend Sub New(ByVal R As Range)
            Range_ = R
        End Sub

        Public ReadOnly Property Range() As Range
            Get
                Return Range_
            End Get
        End Property
    End Class

    ''' <summary>
    ''' A whole story (main text, header or footer).
    ''' </summary>
    Public Class Range
        Private ReadOnly Story_ As Story
        Private ReadOnly Find_ As Find

        Friend Sub New(ByVal S As Story)
            Story_ = S
            ' This Find has no selection, so each Execute searches the whole story from its start
            ' and the range stays the whole story. In Word, a successful Execute on a Range
            ' narrows it to the found text.
            Find_ = New Find(S, Nothing)
        End Sub

        Public ReadOnly Property Find() As Find
            Get
                Return Find_
            End Get
        End Property

        Public ReadOnly Property StoryType() As WdStoryType
            Get
                Return Story_.StoryType
            End Get
        End Property

        ''' <summary>
        ''' StoryRanges already gives each header and footer part, so no range follows.
        ''' </summary>
        Public ReadOnly Property NextStoryRange() As Range
            Get
                Return Nothing
            End Get
        End Property
    End Class

    ''' <summary>
    ''' The insertion point in the main text: a search starts after it and it moves to the end of
    ''' what was found.
    ''' </summary>
    Public Class Selection
        Private ReadOnly Find_ As Find
        Friend Paragraph As Integer = 0
        Friend Offset As Integer = 0

        Friend Sub New(ByVal Main As Story)
            Find_ = New Find(Main, Me)
        End Sub

        Public ReadOnly Property Find() As Find
            Get
                Return Find_
            End Get
        End Property
    End Class

    Public Class Replacement
        Public Property Text() As String = ""
    End Class

    Public Class Find
        Private ReadOnly Story_ As Story
        Private ReadOnly Selection_ As Selection

        Friend Sub New(ByVal S As Story, ByVal Sel As Selection)
            Story_ = S
            Selection_ = Sel
        End Sub

        Public Property Text() As String = ""
        Public ReadOnly Property Replacement() As New Replacement
        ''' <summary>
        ''' Forward, Format and the Match properties other than MatchCase are stored but never read.
        ''' The search always runs forward over literal text, ignoring whole words, wildcards,
        ''' sounds-like and word forms.
        ''' </summary>
        Public Property Forward() As Boolean = True
        Public Property Wrap() As WdFindWrap = WdFindWrap.wdFindStop
        Public Property Format() As Boolean
        Public Property MatchCase() As Boolean
        Public Property MatchWholeWord() As Boolean
        Public Property MatchWildcards() As Boolean
        Public Property MatchSoundsLike() As Boolean
        Public Property MatchAllWordForms() As Boolean

        ''' <summary>
        ''' Finds Text (within a paragraph); wdReplaceOne replaces the next one, wdReplaceAll every
        ''' one. True when Text was found.
        ''' </summary>
        Public Function Execute(Optional ByVal Replace As Object = Nothing) As Boolean
            Dim Mode As WdReplace = If(Replace Is Nothing, WdReplace.wdReplaceNone, CType(Replace, WdReplace))
            ' Special codes such as ^p or ^t are matched as plain characters, and tabs and breaks
            ' are not part of a paragraph's text here. Word reads those codes and sees those
            ' characters.
            If Text = "" Then Return False
            Dim Cmp As StringComparison = If(MatchCase, StringComparison.Ordinal, StringComparison.OrdinalIgnoreCase)
            Dim Paras As List(Of List(Of XElement)) = Story_.Paragraphs()
            Dim StartPara As Integer = 0, StartOffset As Integer = 0
            ' With wdReplaceAll, the selection's position is ignored and the whole main text is
            ' searched, whatever Wrap says. Word with wdFindStop would replace only from the
            ' insertion point onward.
            If Selection_ IsNot Nothing AndAlso Mode <> WdReplace.wdReplaceAll Then
                StartPara = Selection_.Paragraph : StartOffset = Selection_.Offset
            End If

            Dim Found As Boolean = False
            ' The first pass runs from the start point to the end; wdFindContinue wraps to the top.
            For Pass As Integer = 0 To 1
                ' wdFindAsk acts like wdFindStop here, so no question is asked and the search does
                ' not wrap.
                If Pass = 1 AndAlso (Found OrElse Wrap <> WdFindWrap.wdFindContinue OrElse (StartPara = 0 AndAlso StartOffset = 0)) Then Exit For
                For p As Integer = If(Pass = 0, StartPara, 0) To Paras.Count - 1
                    Dim From As Integer = If(Pass = 0 AndAlso p = StartPara, StartOffset, 0)
                    Dim Idx As Integer = Story.TextOf(Paras(p)).IndexOf(Text, Math.Min(From, Story.TextOf(Paras(p)).Length), Cmp)
                    While Idx >= 0
                        Found = True
                        Dim Repl As String = If(Mode = WdReplace.wdReplaceNone, Text, Replacement.Text)
                        If Mode <> WdReplace.wdReplaceNone Then Story_.ReplaceAt(Paras(p), Idx, Text.Length, Repl)
                        If Mode <> WdReplace.wdReplaceAll Then
                            ' The selection becomes an insertion point just after the found or
                            ' replaced text. Word selects the found text itself, or the
                            ' replacement.
                            If Selection_ IsNot Nothing Then Selection_.Paragraph = p : Selection_.Offset = Idx + Repl.Length
                            Return True
                        End If
                        Idx = Story.TextOf(Paras(p)).IndexOf(Text, Idx + Repl.Length, Cmp)
                    End While
                Next
            Next
            Return Found
        End Function
    End Class

End Namespace
