' Stands in for Microsoft SQL Server: splits T-SQL text into tokens for the stand-in's rewriter.
Imports System.Text

Namespace Engine

    Public Enum TokKind
        Word        ' identifier or keyword
        Quoted      ' [name] or "name"
        Str         ' 'text' or N'text'
        Num         ' number or 0x... binary
        Var         ' @name
        SysVar      ' @@name
        Temp        ' #name or ##name
        Op          ' punctuation and operators
    End Enum

    Public Class Token
        Public Kind As TokKind
        Public Value As String          ' name or text without quotes; operators as written
        Public Start As Integer
        Public Length As Integer
        Public Text As String           ' SQLite text written for the token ("" leaves it out)
        Public Prefix As String = ""
        Public Suffix As String = ""

        Public ReadOnly Property Up As String
            Get
                If Kind = TokKind.Word Then Return Value.ToUpperInvariant
                Return ""
            End Get
        End Property

        Public Function IsWord(ParamArray words() As String) As Boolean
            If Kind <> TokKind.Word Then Return False
            For Each w As String In words
                If String.Equals(Value, w, StringComparison.OrdinalIgnoreCase) Then Return True
            Next
            Return False
        End Function

        Public Function IsOp(ByVal op As String) As Boolean
            Return Kind = TokKind.Op AndAlso Value = op
        End Function

        ' A name: a word or a quoted identifier.
        Public ReadOnly Property IsName As Boolean
            Get
                Return Kind = TokKind.Word OrElse Kind = TokKind.Quoted
            End Get
        End Property

        Public Function Clone() As Token
            Return DirectCast(MemberwiseClone(), Token)
        End Function

        Public Overrides Function ToString() As String
            Return Value
        End Function
    End Class

    Public Class SqlSyntaxError
        Inherits Exception
        Public Sub New(ByVal msg As String)
            MyBase.New(msg)
        End Sub
    End Class

    Public Module Lexer

#Region " Tokenize "
        Public Function Tokenize(ByVal sql As String) As List(Of Token)
            Dim toks As New List(Of Token)
            Dim i As Integer = 0
            Dim n As Integer = sql.Length
            While i < n
                Dim c As Char = sql(i)
                If Char.IsWhiteSpace(c) Then
                    i += 1
                    Continue While
                End If
                ' comments
                If c = "-"c AndAlso i + 1 < n AndAlso sql(i + 1) = "-"c Then
                    While i < n AndAlso sql(i) <> ControlChars.Lf
                        i += 1
                    End While
                    Continue While
                End If
                ' An unclosed block comment silently swallows the rest of the batch here, whereas
                ' SQL Server rejects the batch with a missing end comment mark error.
                If c = "/"c AndAlso i + 1 < n AndAlso sql(i + 1) = "*"c Then
                    Dim depth As Integer = 0
                    Do
                        If i + 1 < n AndAlso sql(i) = "/"c AndAlso sql(i + 1) = "*"c Then
                            depth += 1 : i += 2
                        ElseIf i + 1 < n AndAlso sql(i) = "*"c AndAlso sql(i + 1) = "/"c Then
                            depth -= 1 : i += 2
                        Else
                            i += 1
                        End If
                    Loop While depth > 0 AndAlso i < n
                    Continue While
                End If

                Dim t As New Token With {.Start = i}
                ' The N prefix is dropped, so N'abc' and 'abc' give identical Str tokens, while
                ' SQL Server keeps them apart as nvarchar and varchar literals.
                If (c = "N"c OrElse c = "n"c) AndAlso i + 1 < n AndAlso sql(i + 1) = "'"c Then
                    t.Kind = TokKind.Str
                    i = ReadQuoted(sql, i + 1, "'"c, "'"c, t.Value)
                ElseIf c = "'"c Then
                    t.Kind = TokKind.Str
                    i = ReadQuoted(sql, i, "'"c, "'"c, t.Value)
                ElseIf c = "["c Then
                    t.Kind = TokKind.Quoted
                    i = ReadQuoted(sql, i, "["c, "]"c, t.Value)
                ElseIf c = """"c Then
                    t.Kind = TokKind.Quoted
                    i = ReadQuoted(sql, i, """"c, """"c, t.Value)
                ElseIf c = "@"c Then
                    Dim j As Integer = i + 1
                    If j < n AndAlso sql(j) = "@"c Then
                        t.Kind = TokKind.SysVar
                        j += 1
                    Else
                        t.Kind = TokKind.Var
                    End If
                    While j < n AndAlso IsWordChar(sql(j))
                        j += 1
                    End While
                    t.Value = sql.Substring(i, j - i)
                    i = j
                ElseIf c = "#"c AndAlso i + 1 < n AndAlso (IsWordChar(sql(i + 1))) Then
                    Dim j As Integer = i + 1
                    While j < n AndAlso IsWordChar(sql(j))
                        j += 1
                    End While
                    t.Kind = TokKind.Temp
                    t.Value = sql.Substring(i, j - i)
                    i = j
                ElseIf c = "0"c AndAlso i + 1 < n AndAlso (sql(i + 1) = "x"c OrElse sql(i + 1) = "X"c) Then
                    Dim j As Integer = i + 2
                    While j < n AndAlso Uri.IsHexDigit(sql(j))
                        j += 1
                    End While
                    t.Kind = TokKind.Num
                    t.Value = sql.Substring(i, j - i)
                    i = j
                ElseIf Char.IsDigit(c) OrElse (c = "."c AndAlso i + 1 < n AndAlso Char.IsDigit(sql(i + 1))) Then
                    Dim j As Integer = i
                    While j < n AndAlso Char.IsDigit(sql(j))
                        j += 1
                    End While
                    If j < n AndAlso sql(j) = "."c Then
                        j += 1
                        While j < n AndAlso Char.IsDigit(sql(j))
                            j += 1
                        End While
                    End If
                    If j < n AndAlso (sql(j) = "e"c OrElse sql(j) = "E"c) AndAlso j + 1 < n AndAlso (Char.IsDigit(sql(j + 1)) OrElse ((sql(j + 1) = "-"c OrElse sql(j + 1) = "+"c) AndAlso j + 2 < n AndAlso Char.IsDigit(sql(j + 2)))) Then
                        j += 2
                        While j < n AndAlso Char.IsDigit(sql(j))
                            j += 1
                        End While
                    End If
                    t.Kind = TokKind.Num
                    t.Value = sql.Substring(i, j - i)
                    i = j
                ElseIf IsWordStart(c) Then
                    Dim j As Integer = i + 1
                    While j < n AndAlso IsWordChar(sql(j))
                        j += 1
                    End While
                    t.Kind = TokKind.Word
                    t.Value = sql.Substring(i, j - i)
                    i = j
                Else
                    t.Kind = TokKind.Op
                    Dim two As String = If(i + 1 < n, sql.Substring(i, 2), "")
                    Select Case two
                        ' SQL Server also has the compound operators %=, &=, |= and ^=, but here
                        ' each splits into two Op tokens, such as "%" and then "=".
                        Case "<=", ">=", "<>", "!=", "!<", "!>", "||", "+=", "-=", "*=", "/=", "::"
                            t.Value = two
                            i += 2
                        Case Else
                            t.Value = c.ToString
                            i += 1
                    End Select
                End If
                t.Length = i - t.Start
                t.Text = DefaultText(t)
                toks.Add(t)
            End While
            Return toks
        End Function

        Private Function ReadQuoted(ByVal sql As String, ByVal i As Integer, ByVal open As Char, ByVal close As Char, ByRef value As String) As Integer
            Dim sb As New StringBuilder
            Dim j As Integer = i + 1
            While True
                If j >= sql.Length Then
                    If open = "'"c Then Throw New SqlSyntaxError("Unclosed quotation mark after the character string '" & sb.ToString & "'.")
                    Throw New SqlSyntaxError("Unclosed quoted identifier '" & sb.ToString & "'.")
                End If
                If sql(j) = close Then
                    If j + 1 < sql.Length AndAlso sql(j + 1) = close Then
                        sb.Append(close)
                        j += 2
                        Continue While
                    End If
                    value = sb.ToString
                    Return j + 1
                End If
                sb.Append(sql(j))
                j += 1
            End While
            Return j
        End Function

        Private Function IsWordStart(ByVal c As Char) As Boolean
            Return Char.IsLetter(c) OrElse c = "_"c
        End Function

        Private Function IsWordChar(ByVal c As Char) As Boolean
            Return Char.IsLetterOrDigit(c) OrElse c = "_"c OrElse c = "$"c OrElse c = "#"c OrElse c = "@"c
        End Function
#End Region

#Region " Text "
        Public Function QuoteName(ByVal name As String) As String
            Return """" & name.Replace("""", """""") & """"
        End Function

        Public Function QuoteString(ByVal s As String) As String
            Return "'" & s.Replace("'", "''") & "'"
        End Function

        Public Function DefaultText(ByVal t As Token) As String
            Select Case t.Kind
                Case TokKind.Quoted
                    Return QuoteName(t.Value)
                Case TokKind.Str
                    Return QuoteString(t.Value)
                Case TokKind.Var
                    Return t.Value.ToLowerInvariant
                Case TokKind.Num
                    If t.Value.StartsWith("0x", StringComparison.OrdinalIgnoreCase) Then
                        Dim hex As String = t.Value.Substring(2)
                        If hex.Length Mod 2 = 1 Then hex = "0" & hex
                        Return "X'" & hex & "'"
                    End If
                    Return t.Value
                Case TokKind.Op
                    Select Case t.Value
                        Case "!<" : Return ">="
                        Case "!>" : Return "<="
                    End Select
                    Return t.Value
                Case Else
                    Return t.Value
            End Select
        End Function

        ' Writes tokens [a, b) as SQLite text.
        Public Function Render(ByVal toks As IList(Of Token), Optional ByVal a As Integer = 0, Optional ByVal b As Integer = -1) As String
            If b < 0 Then b = toks.Count
            Dim sb As New StringBuilder
            For i As Integer = a To b - 1
                Dim t As Token = toks(i)
                Dim s As String = t.Prefix & t.Text & t.Suffix
                If s.Length = 0 Then Continue For
                If sb.Length > 0 Then sb.Append(" "c)
                sb.Append(s)
            Next
            Return sb.ToString
        End Function

        ' The source text of tokens [a, b).
        Public Function SourceText(ByVal sql As String, ByVal toks As IList(Of Token), ByVal a As Integer, ByVal b As Integer) As String
            If a >= b OrElse a >= toks.Count Then Return ""
            Dim s As Integer = toks(a).Start
            Dim e As Integer = toks(b - 1).Start + toks(b - 1).Length
            Return sql.Substring(s, e - s)
        End Function

        ' Index of the ")" matching the "(" at i (or -1).
        Public Function MatchParen(ByVal toks As IList(Of Token), ByVal i As Integer) As Integer
            Dim depth As Integer = 0
            For j As Integer = i To toks.Count - 1
                If toks(j).IsOp("(") Then
                    depth += 1
                ElseIf toks(j).IsOp(")") Then
                    depth -= 1
                    If depth = 0 Then Return j
                End If
            Next
            Return -1
        End Function

        ' Index of the "(" matching the ")" at i (or -1).
        Public Function MatchParenBack(ByVal toks As IList(Of Token), ByVal i As Integer) As Integer
            Dim depth As Integer = 0
            For j As Integer = i To 0 Step -1
                If toks(j).IsOp(")") Then
                    depth += 1
                ElseIf toks(j).IsOp("(") Then
                    depth -= 1
                    If depth = 0 Then Return j
                End If
            Next
            Return -1
        End Function

        ' Splits [a, b) at top-level commas.
        Public Function SplitTop(ByVal toks As IList(Of Token), ByVal a As Integer, ByVal b As Integer, Optional ByVal sep As String = ",") As List(Of Integer())
            Dim parts As New List(Of Integer())
            Dim depth As Integer = 0, caseDepth As Integer = 0
            Dim s As Integer = a
            For i As Integer = a To b - 1
                Dim t As Token = toks(i)
                If t.IsOp("(") Then
                    depth += 1
                ElseIf t.IsOp(")") Then
                    depth -= 1
                ElseIf t.IsWord("CASE") Then
                    caseDepth += 1
                ElseIf t.IsWord("END") AndAlso caseDepth > 0 Then
                    caseDepth -= 1
                ElseIf depth = 0 AndAlso caseDepth = 0 AndAlso t.IsOp(sep) Then
                    parts.Add(New Integer() {s, i})
                    s = i + 1
                End If
            Next
            If s < b OrElse parts.Count > 0 Then parts.Add(New Integer() {s, b})
            Return parts
        End Function
#End Region

    End Module

End Namespace
