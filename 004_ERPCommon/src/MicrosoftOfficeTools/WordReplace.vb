' Opens a Word document through Office automation, rewrites text in it and then closes Word, using
' one new Word instance per call. Each public method creates its own Application, opens FileName_
' and runs Word's Find/Replace over one scope: the main text from the selection, the footers of
' every section, or every story. Find_ and Replace_ are parallel arrays, so the entries at the
' same index form one pair, and pairs are applied in index order. On any exception the message is
' shown in a message box, and the Finally block passes the still-running instance to
' QuitWithoutSaving.
Imports Microsoft.Office.Interop

Namespace MicrosoftOfficeTools
Public Class WordReplace
    ''' <summary>
    ''' Replaces each Find_ entry with the Replace_ entry at the same index in the document's main
    ''' text. An empty Find_ runs no passes. If Replace_ is shorter than Find_, the index error ends
    ''' in the message box, and Word is then shut down through QuitWithoutSaving.
    ''' </summary>
    Public Sub ReplaceWordFile(ByVal FileName_ As String, ByVal Find_() As String, ByVal Replace_() As String)
        Dim oWordApplication As Microsoft.Office.Interop.Word.Application = Nothing
        Try
            oWordApplication = New Microsoft.Office.Interop.Word.Application()
            Dim oWordDocuments As Microsoft.Office.Interop.Word.Documents = oWordApplication.Documents
            Dim oWordDocument As Microsoft.Office.Interop.Word.Document = oWordDocuments.Open(FileName_)

            'List of found/replace pairs

            For LoopX As Integer = LBound(Find_) To UBound(Find_)
                ' Find on the Selection starts at the insertion point, which is at the start of a
                ' freshly opened document. wdFindContinue wraps the search, and every Match option
                ' is cleared, so each pair matches as plain, case-insensitive text.
                With oWordApplication.Selection.Find
                    .Text = Find_(LoopX)
                    .Replacement.Text = Replace_(LoopX)
                    .Forward = True
                    .Wrap = Microsoft.Office.Interop.Word.WdFindWrap.wdFindContinue
                    .Format = False
                    .MatchCase = False
                    .MatchWholeWord = False
                    .MatchWildcards = False
                    .MatchSoundsLike = False
                    .MatchAllWordForms = False
                End With

                oWordApplication.Selection.Find.Execute(Replace:=Microsoft.Office.Interop.Word.WdReplace.wdReplaceAll)
            Next

            'this note: if a dialog appears asking you to save, it is unable to overwrite the existing file. 
            'you are probably attempting to save the file in a location where you do not have permission to save, 
            'such as in the root of the c: drive AKA c:\

            oWordApplication.ActiveDocument.Close()
            oWordApplication.Quit(-1)
            ' Clearing the reference makes the Finally block skip QuitWithoutSaving after a normal
            ' quit. The call does real work only on the exception path, where this line is never
            ' reached.
            oWordApplication = Nothing
        Catch ex As Exception
            MsgBox(ex.Message)
        Finally
            QuitWithoutSaving(oWordApplication)
        End Try
    End Sub
    ''' <summary>
    ''' Numbers occurrences of the literal placeholder replace_current_page one at a time with
    ''' consecutive integers.
    ''' </summary>
    Public Sub ReplaceWordFile_PageNumber(ByVal FileName_ As String, ByVal PageNumberStartFrom_ As Integer)
        Dim oWordApplication As Microsoft.Office.Interop.Word.Application = Nothing
        Try
            oWordApplication = New Microsoft.Office.Interop.Word.Application
            Dim oWordDocuments As Microsoft.Office.Interop.Word.Documents = oWordApplication.Documents
            Dim oWordDocument As Microsoft.Office.Interop.Word.Document = oWordDocuments.Open(FileName_)

            ' Each pass replaces a single occurrence, so k rises by one per placeholder. For
            ' example, a start of 3 with three placeholders gives 3, 4 and 5, and the fourth
            ' Execute finds nothing and exits the loop. The bound stops numbering at 100, and a
            ' start above 100 runs no passes.
            For k As Integer = PageNumberStartFrom_ To 100
                With oWordApplication.Selection.Find
                    .Text = "replace_current_page"
                    .Replacement.Text = k.ToString
                    .Forward = True
                    .Wrap = Microsoft.Office.Interop.Word.WdFindWrap.wdFindContinue
                    .Format = False
                    .MatchCase = False
                    .MatchWholeWord = False
                    .MatchWildcards = False
                    .MatchSoundsLike = False
                    .MatchAllWordForms = False
                End With

                ' Execute returns False when no placeholder is left, which ends the numbering
                ' early.
                Dim found As Boolean = oWordApplication.Selection.Find.Execute(Replace:=Microsoft.Office.Interop.Word.WdReplace.wdReplaceOne)

                If found = False Then Exit For
            Next

            oWordApplication.ActiveDocument.Close()
            oWordApplication.Quit(-1)
            oWordApplication = Nothing
        Catch ex As Exception
            MsgBox(ex.Message)
        Finally
            QuitWithoutSaving(oWordApplication)
        End Try
    End Sub
    ''' <summary>
    ''' Applies the same index-paired replacements as ReplaceWordFile, but only inside footers.
    ''' </summary>
    Public Sub ReplaceWordFileFooter(ByVal FileName_ As String, ByVal Find_() As String, ByVal Replace_() As String)
        Dim oWordApplication As Microsoft.Office.Interop.Word.Application = Nothing
        Try
            oWordApplication = New Microsoft.Office.Interop.Word.Application()
            Dim oWordDocuments As Microsoft.Office.Interop.Word.Documents = oWordApplication.Documents
            Dim oWordDocument As Microsoft.Office.Interop.Word.Document = oWordDocuments.Open(FileName_)

            For LoopX As Integer = LBound(Find_) To UBound(Find_)
                ' section and myFooter are untyped, so these calls are late-bound. Each footer of
                ' each section is searched through its own Range. Footers that are linked between
                ' sections may be searched more than once.
                For Each section In oWordDocument.Sections
                    For Each myFooter In section.Footers
                        With CType(myFooter.Range, Microsoft.Office.Interop.Word.Range).Find
                            .Text = Find_(LoopX)
                            .Replacement.Text = Replace_(LoopX)
                            .Forward = True
                            .Wrap = Microsoft.Office.Interop.Word.WdFindWrap.wdFindContinue
                            .Format = False
                            .MatchCase = False
                            .MatchWholeWord = False
                            .MatchWildcards = False
                            .MatchSoundsLike = False
                            .MatchAllWordForms = False
                            .Execute(Replace:=Microsoft.Office.Interop.Word.WdReplace.wdReplaceAll)
                        End With
                    Next myFooter
                Next section
            Next

            'this note: if a dialog appears asking you to save, it is unable to overwrite the existing file. 
            'you are probably attempting to save the file in a location where you do not have permission to save, 
            'such as in the root of the c: drive AKA c:\

            oWordApplication.ActiveDocument.Close()
            oWordApplication.Quit(-1)
            oWordApplication = Nothing
            oWordDocument = Nothing
        Catch ex As Exception
            MsgBox(ex.Message)
        Finally
            QuitWithoutSaving(oWordApplication)
        End Try

    End Sub
    ''' <summary>
    ''' Applies the pairs across every story of the document, including the body, headers, footers,
    ''' text boxes and the other stories Word keeps separately.
    ''' </summary>
    Public Sub ReplaceWordFileAnywhere(ByVal FileName_ As String, ByVal Find_() As String, ByVal Replace_() As String)
        Dim oWordApplication As Microsoft.Office.Interop.Word.Application = Nothing
        Try
            oWordApplication = New Microsoft.Office.Interop.Word.Application()
            Dim oWordDocuments As Microsoft.Office.Interop.Word.Documents = oWordApplication.Documents
            Dim oWordDocument As Microsoft.Office.Interop.Word.Document = oWordDocuments.Open(FileName_)

            For LoopX As Integer = LBound(Find_) To UBound(Find_)

                Dim storyType As Long = oWordDocument.Sections(1).Headers(Microsoft.Office.Interop.Word.WdHeaderFooterIndex.wdHeaderFooterPrimary).Range.StoryType
                ' StoryRanges yields the first range of each story type. NextStoryRange then walks
                ' to the further ranges of that type, such as the headers of later sections, until
                ' it returns Nothing, so the Do loop reaches all of them.
                For Each wrdStoryRng As Microsoft.Office.Interop.Word.Range In oWordDocument.StoryRanges
                    Dim rngReplace As Microsoft.Office.Interop.Word.Range = wrdStoryRng
                    Do
                        With rngReplace.Find
                            .Text = Find_(LoopX)
                            .Replacement.Text = Replace_(LoopX)
                            .Wrap = Microsoft.Office.Interop.Word.WdFindWrap.wdFindContinue
                            .Format = False
                            .MatchCase = False
                            .MatchWholeWord = False
                            .MatchWildcards = False
                            .MatchSoundsLike = False
                            .MatchAllWordForms = False
                        End With
                        rngReplace.Find.Execute(Replace:=Microsoft.Office.Interop.Word.WdReplace.wdReplaceAll)
                        rngReplace = rngReplace.NextStoryRange
                    Loop Until rngReplace Is Nothing
                Next
            Next

            'this note: if a dialog appears asking you to save, it is unable to overwrite the existing file. 
            'you are probably attempting to save the file in a location where you do not have permission to save, 
            'such as in the root of the c: drive AKA c:\

            oWordApplication.ActiveDocument.Close()
            oWordApplication.Quit(-1)
            oWordApplication = Nothing
            oWordDocument = Nothing
        Catch ex As Exception
            MsgBox(ex.Message)
        Finally
            QuitWithoutSaving(oWordApplication)
        End Try

    End Sub

    ''' <summary>
    ''' Quits an instance that is still open after a failure. Nothing means the normal path already
    ''' quit Word and cleared the reference. Errors from Quit are swallowed, so that this call from
    ''' a Finally block does not raise a new exception.
    ''' </summary>
    Private Sub QuitWithoutSaving(ByVal WordApplication_ As Microsoft.Office.Interop.Word.Application)
        If WordApplication_ Is Nothing Then Return
        Try
            WordApplication_.Quit(0)
        Catch
        End Try
    End Sub

    Private Sub FindReplaceAlmostAnywhere()
    End Sub

End Class
End Namespace
