' Stands in for Microsoft SQL Server: CREATE TABLE / ALTER TABLE / CREATE INDEX ... rewritten for SQLite.
' Columns keep their SQL Server type as "t_<type>" (identity columns: INTEGER PRIMARY KEY AUTOINCREMENT,
' their type in a comment); text columns compare case-insensitively as SQL Server's
' default collation does. ALTER TABLE changes that SQLite lacks edit the stored CREATE TABLE text.
Imports System.Text

Namespace Engine

    Public Module Ddl

        Private ReadOnly SegmentWords As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
            "CONSTRAINT", "NOT", "NULL", "DEFAULT", "PRIMARY", "UNIQUE", "REFERENCES", "CHECK", "COLLATE", "GENERATED", "FOREIGN"}

#Region " Names and types "
        ' A (multi-part) table name at toks(i): its SQLite name; i moves past it.
        Public Function TableName(ByVal ctx As RewriteContext, ByVal toks As IList(Of Token), ByRef i As Integer, ByRef isTemp As Boolean) As String
            isTemp = False
            If i >= toks.Count Then Throw New SqlError(102, "Incorrect syntax: a table name is missing.", 15)
            If toks(i).Kind = TokKind.Temp Then
                isTemp = True
                i += 1
                Return ctx.Session.TempName(toks(i - 1).Value)
            End If
            If toks(i).Kind = TokKind.Var Then
                Dim v As VarInfo = Nothing
                If ctx.Vars.TryGetValue(toks(i).Value, v) AndAlso v.TableName IsNot Nothing Then
                    isTemp = True
                    i += 1
                    Return v.TableName
                End If
                Throw New SqlError(1087, "Must declare the table variable """ & toks(i).Value & """.", 15)
            End If
            If Not toks(i).IsName Then Throw New SqlError(102, "Incorrect syntax near '" & toks(i).Value & "'.", 15)
            Dim name As String = toks(i).Value
            i += 1
            While i + 1 < toks.Count AndAlso toks(i).IsOp(".")
                i += 1
                If toks(i).IsOp(".") Then Continue While
                If toks(i).Kind = TokKind.Temp Then
                    isTemp = True
                    name = ctx.Session.TempName(toks(i).Value)
                Else
                    ' Each further part replaces the name, so only the last part counts. A
                    ' database or schema prefix is dropped, and db.dbo.t opens t of this database.
                    ' SQL Server would look in the named database and schema.
                    name = toks(i).Value
                End If
                i += 1
            End While
            Return name
        End Function

        ' The stored column type: t_nvarchar(50), t_decimal(18,2), t_nvarchar(-1) for MAX.
        Public Function StoredType(ByVal t As TypeSpec) As String
            Dim s As String = "t_" & t.Name
            If t.Name = "decimal" OrElse t.Name = "numeric" Then
                s &= "(" & t.Prec & "," & t.Scale & ")"
            ElseIf t.Length <> 0 Then
                s &= "(" & t.Length & ")"
            End If
            Return s
        End Function

        ' An identity column is SQLite's INTEGER PRIMARY KEY; its SQL Server type stays in a comment.
        Private Function IdentityType(ByVal t As TypeSpec) As String
            Return "INTEGER /*tsql:" & StoredType(t).Substring(2) & "*/"
        End Function

        Private Function NeedsNoCase(ByVal t As TypeSpec) As Boolean
            Return t.IsChar OrElse t.Name = "uniqueidentifier"
        End Function

        Private Function Names(ByVal toks As IList(Of Token), ByVal open As Integer, ByRef close As Integer) As List(Of String)
            If open >= toks.Count OrElse Not toks(open).IsOp("(") Then Throw New SqlError(102, "Incorrect syntax: a column list is missing.", 15)
            close = Lexer.MatchParen(toks, open)
            Dim list As New List(Of String)
            For k As Integer = open + 1 To close - 1
                If toks(k).IsName AndAlso Not toks(k).IsWord("ASC", "DESC") Then list.Add(toks(k).Value)
            Next
            Return list
        End Function

        Private Function QuoteList(ByVal names As List(Of String)) As String
            Return String.Join(", ", names.Select(Function(n) Lexer.QuoteName(n)))
        End Function

        Private Function Rewrite(ByVal ctx As RewriteContext, ByVal toks As List(Of Token), ByVal a As Integer, ByVal b As Integer) As String
            Return New Rewriter(ctx, toks.GetRange(a, b - a)).Run()
        End Function

        ' End (exclusive) of a DEFAULT value starting at i: (expr), literal, -number, function().
        Private Function DefaultEnd(ByVal toks As IList(Of Token), ByVal i As Integer) As Integer
            If toks(i).IsOp("(") Then Return Lexer.MatchParen(toks, i) + 1
            If (toks(i).IsOp("-") OrElse toks(i).IsOp("+")) AndAlso i + 1 < toks.Count Then Return i + 2
            If toks(i).IsName AndAlso i + 1 < toks.Count AndAlso toks(i + 1).IsOp("(") Then Return Lexer.MatchParen(toks, i + 1) + 1
            Return i + 1
        End Function
#End Region

#Region " Columns and constraints "
        Public Class ColumnInfo
            Public Name As String
            Public Type As TypeSpec
            Public Identity As Boolean
            Public Seed As Long = 1
            Public NotNull As Boolean
            Public Plain As String            ' name, type, collation
            Public Segments As New List(Of String)
            Public DefaultSql As String
            Public IsPk As Boolean, IsUnique As Boolean
        End Class

        ' One column definition [a, b).
        Public Function Column(ByVal ctx As RewriteContext, ByVal toks As List(Of Token), ByVal a As Integer, ByVal b As Integer) As ColumnInfo
            Dim c As New ColumnInfo With {.Name = toks(a).Value}
            Dim k As Integer = a + 1
            If k < b AndAlso toks(k).IsWord("AS") Then
                ' computed column
                Dim e As Integer = b
                If toks(e - 1).IsWord("PERSISTED") Then e -= 1
                c.Plain = Lexer.QuoteName(c.Name)
                ' Computed columns are always VIRTUAL here and PERSISTED is dropped, so the value
                ' is computed on read. SQL Server stores a persisted column's value.
                c.Segments.Add("GENERATED ALWAYS AS (" & Rewrite(ctx, toks, k + 1, e) & ") VIRTUAL")
                Return c
            End If
            Dim ts As Integer = k
            While k < b AndAlso toks(k).IsName AndAlso (k = ts OrElse toks(k).IsWord("PRECISION", "VARYING"))
                k += 1
            End While
            If k < b AndAlso toks(k).IsOp("(") Then k = Lexer.MatchParen(toks, k) + 1
            Dim typeText As New StringBuilder
            For q As Integer = ts To k - 1
                typeText.Append(toks(q).Value)
                If toks(q).IsName AndAlso q + 1 < k AndAlso toks(q + 1).IsName Then typeText.Append(" ")
            Next
            c.Type = TypeSpec.Parse(typeText.ToString)
            If c.Type Is Nothing Then Throw New SqlError(2715, "Column, parameter, or variable #1: Cannot find data type " & typeText.ToString & ".")
            ' NOCASE folds only ASCII letters, so é and É differ here. SQL Server's default
            ' case-insensitive collations fold those letters too.
            Dim collate As String = If(NeedsNoCase(c.Type), "NOCASE", Nothing)
            Dim pending As String = ""
            While k < b
                Dim t As Token = toks(k)
                If t.IsWord("IDENTITY") Then
                    c.Identity = True
                    k += 1
                    If k < b AndAlso toks(k).IsOp("(") Then
                        Dim e As Integer = Lexer.MatchParen(toks, k)
                        Dim parts As List(Of Integer()) = Lexer.SplitTop(toks, k + 1, e)
                        If parts.Count > 0 Then
                            Dim st As String = String.Join("", toks.GetRange(parts(0)(0), parts(0)(1) - parts(0)(0)).Select(Function(x) x.Value))
                            ' Only the seed is read; the increment of IDENTITY(seed, increment) is
                            ' ignored, so values grow by one as with SQLite's AUTOINCREMENT. SQL
                            ' Server steps by the given increment.
                            Long.TryParse(st, c.Seed)
                        End If
                        k = e + 1
                    End If
                ElseIf t.IsWord("NOT") AndAlso k + 1 < b AndAlso toks(k + 1).IsWord("NULL") Then
                    c.NotNull = True
                    k += 2
                ElseIf t.IsWord("NOT") AndAlso k + 2 < b AndAlso toks(k + 1).IsWord("FOR") Then
                    k += 3   ' NOT FOR REPLICATION
                ElseIf t.IsWord("NULL") Then
                    k += 1
                ElseIf t.IsWord("CONSTRAINT") AndAlso k + 1 < b Then
                    pending = "CONSTRAINT " & Lexer.QuoteName(toks(k + 1).Value) & " "
                    k += 2
                    Continue While
                ElseIf t.IsWord("DEFAULT") AndAlso k + 1 < b Then
                    Dim e As Integer = DefaultEnd(toks, k + 1)
                    c.DefaultSql = Rewrite(ctx, toks, k + 1, e)
                    c.Segments.Add(pending & "DEFAULT (" & c.DefaultSql & ")")
                    k = e
                ElseIf t.IsWord("PRIMARY") Then
                    c.IsPk = True
                    k += 2
                    While k < b AndAlso toks(k).IsWord("CLUSTERED", "NONCLUSTERED", "ASC", "DESC")
                        k += 1
                    End While
                    If k < b AndAlso toks(k).IsWord("WITH") AndAlso k + 1 < b AndAlso toks(k + 1).IsOp("(") Then k = Lexer.MatchParen(toks, k + 1) + 1
                    ' A primary key column other than the identity column can hold NULL in SQLite
                    ' unless NOT NULL is written too, and nothing adds it here. SQL Server makes
                    ' every primary key column NOT NULL.
                    c.Segments.Add(pending & "PRIMARY KEY")
                ElseIf t.IsWord("UNIQUE") Then
                    c.IsUnique = True
                    k += 1
                    While k < b AndAlso toks(k).IsWord("CLUSTERED", "NONCLUSTERED")
                        k += 1
                    End While
                    ' A UNIQUE column in SQLite admits any number of NULLs, while SQL Server's
                    ' UNIQUE constraint allows only one NULL.
                    c.Segments.Add(pending & "UNIQUE")
                ElseIf t.IsWord("FOREIGN") OrElse t.IsWord("REFERENCES") Then
                    If t.IsWord("FOREIGN") Then k += 2
                    Dim e As Integer
                    c.Segments.Add(pending & References(ctx, toks, k, b, e))
                    k = e
                ElseIf t.IsWord("CHECK") Then
                    k += 1
                    If k + 2 < b AndAlso toks(k).IsWord("NOT") Then k += 3
                    Dim e As Integer = Lexer.MatchParen(toks, k)
                    c.Segments.Add(pending & "CHECK (" & Rewrite(ctx, toks, k + 1, e) & ")")
                    k = e + 1
                ElseIf t.IsWord("COLLATE") AndAlso k + 1 < b Then
                    Dim cs As String = toks(k + 1).Value.ToUpperInvariant
                    ' Only _CS and _BIN in the collation name matter, and every other collation
                    ' becomes NOCASE, so accent-insensitive options are dropped. Under SQL Server,
                    ' an _AI collation treats é and e as equal.
                    collate = If(cs.Contains("_CS") OrElse cs.Contains("_BIN"), "BINARY", "NOCASE")
                    k += 2
                ElseIf t.IsWord("ROWGUIDCOL", "SPARSE", "FILESTREAM", "PERSISTED") Then
                    k += 1
                ElseIf t.IsWord("WITH") AndAlso k + 1 < b AndAlso toks(k + 1).IsOp("(") Then
                    k = Lexer.MatchParen(toks, k + 1) + 1
                Else
                    Throw New SqlError(102, "Incorrect syntax near '" & t.Value & "' (the SQL Server stand-in reads column " & c.Name & ").", 15)
                End If
                pending = ""
            End While
            c.Plain = Lexer.QuoteName(c.Name) & " " & StoredType(c.Type) & If(collate IsNot Nothing, " COLLATE " & collate, "")
            Return c
        End Function

        ' REFERENCES t [(cols)] [ON DELETE/UPDATE action]... starting at toks(k) = REFERENCES; e: end.
        Private Function References(ByVal ctx As RewriteContext, ByVal toks As List(Of Token), ByVal k As Integer, ByVal b As Integer, ByRef e As Integer) As String
            If Not toks(k).IsWord("REFERENCES") Then Throw New SqlError(102, "Incorrect syntax near '" & toks(k).Value & "'.", 15)
            k += 1
            Dim isTemp As Boolean
            Dim sb As New StringBuilder("REFERENCES " & Lexer.QuoteName(TableName(ctx, toks, k, isTemp)))
            If k < b AndAlso toks(k).IsOp("(") Then
                Dim close As Integer
                sb.Append(" (" & QuoteList(Names(toks, k, close)) & ")")
                k = close + 1
            End If
            While k < b
                If toks(k).IsWord("ON") AndAlso k + 2 < b Then
                    sb.Append(" ON " & toks(k + 1).Value.ToUpperInvariant)
                    k += 2
                    If toks(k).IsWord("CASCADE") Then
                        sb.Append(" CASCADE") : k += 1
                    ElseIf toks(k).IsWord("NO") Then
                        sb.Append(" NO ACTION") : k += 2
                    ElseIf toks(k).IsWord("SET") Then
                        sb.Append(" SET " & toks(k + 1).Value.ToUpperInvariant) : k += 2
                    End If
                ElseIf toks(k).IsWord("NOT") AndAlso k + 2 < b AndAlso toks(k + 1).IsWord("FOR") Then
                    k += 3
                Else
                    Exit While
                End If
            End While
            e = k
            Return sb.ToString
        End Function

        Public Function IsTableConstraint(ByVal toks As IList(Of Token), ByVal a As Integer) As Boolean
            Return toks(a).IsWord("CONSTRAINT", "PRIMARY", "UNIQUE", "FOREIGN", "CHECK", "INDEX")
        End Function

        ' A table constraint [a, b) as SQLite writes it. kind: PK / UQ / F / C / D / INDEX.
        Public Function TableConstraint(ByVal ctx As RewriteContext, ByVal toks As List(Of Token), ByVal a As Integer, ByVal b As Integer,
                                        ByRef kind As String, ByRef name As String, ByRef cols As List(Of String)) As String
            Dim k As Integer = a
            name = Nothing
            If toks(k).IsWord("CONSTRAINT") Then
                name = toks(k + 1).Value
                k += 2
            End If
            Dim head As String = If(name IsNot Nothing, "CONSTRAINT " & Lexer.QuoteName(name) & " ", "")
            cols = New List(Of String)
            If toks(k).IsWord("PRIMARY") OrElse toks(k).IsWord("UNIQUE") Then
                kind = If(toks(k).IsWord("PRIMARY"), "PK", "UQ")
                k += If(kind = "PK", 2, 1)
                While k < b AndAlso toks(k).IsWord("CLUSTERED", "NONCLUSTERED")
                    k += 1
                End While
                Dim close As Integer
                cols = Names(toks, k, close)
                Return head & If(kind = "PK", "PRIMARY KEY", "UNIQUE") & " (" & QuoteList(cols) & ")"
            ElseIf toks(k).IsWord("FOREIGN") Then
                kind = "F"
                Dim close As Integer
                cols = Names(toks, k + 2, close)
                Dim e As Integer
                Return head & "FOREIGN KEY (" & QuoteList(cols) & ") " & References(ctx, toks, close + 1, b, e)
            ElseIf toks(k).IsWord("CHECK") Then
                kind = "C"
                k += 1
                If k + 2 < b AndAlso toks(k).IsWord("NOT") Then k += 3
                Dim e As Integer = Lexer.MatchParen(toks, k)
                Return head & "CHECK (" & Rewrite(ctx, toks, k + 1, e) & ")"
            ElseIf toks(k).IsWord("DEFAULT") Then
                kind = "D"
                Return ""
            ElseIf toks(k).IsWord("INDEX") Then
                ' An inline INDEX inside CREATE TABLE yields no SQLite text, so no index is made
                ' and a unique one enforces nothing. SQL Server builds that index.
                kind = "INDEX"
                Return ""
            End If
            Throw New SqlError(102, "Incorrect syntax near '" & toks(k).Value & "'.", 15)
        End Function

        ' The column definition as stored.
        Private Function ColumnSql(ByVal c As ColumnInfo, ByVal pkName As String) As String
            If c.Identity Then
                Dim s As String = Lexer.QuoteName(c.Name) & " " & IdentityType(c.Type) & If(pkName IsNot Nothing, " CONSTRAINT " & Lexer.QuoteName(pkName), "") & " PRIMARY KEY AUTOINCREMENT NOT NULL"
                For Each seg As String In c.Segments
                    If Not seg.Contains("PRIMARY KEY") AndAlso Not seg.Contains("DEFAULT") Then s &= " " & seg
                Next
                Return s
            End If
            Dim r As String = c.Plain & If(c.NotNull, " NOT NULL", "")
            For Each seg As String In c.Segments
                r &= " " & seg
            Next
            Return r
        End Function
#End Region

#Region " CREATE TABLE "
        ' CREATE TABLE name (items) ... ; toks(i) is the name. Returns the SQLite statement; seed: identity seed (1 when none).
        Public Function CreateTable(ByVal ctx As RewriteContext, ByVal toks As List(Of Token), ByVal i As Integer, ByVal forcedName As String,
                                    ByRef name As String, ByRef isTemp As Boolean, ByRef seed As Long) As String
            If forcedName IsNot Nothing Then
                name = forcedName
                isTemp = True
            Else
                name = TableName(ctx, toks, i, isTemp)
            End If
            If i >= toks.Count OrElse Not toks(i).IsOp("(") Then Throw New SqlError(102, "Incorrect syntax near '" & name & "'.", 15)
            Dim close As Integer = Lexer.MatchParen(toks, i)
            If close < 0 Then Throw New SqlError(102, "Incorrect syntax: ')' expected.", 15)
            Dim parts As List(Of Integer()) = Lexer.SplitTop(toks, i + 1, close)
            ' the identity column and the table's primary key
            Dim cols As New List(Of ColumnInfo)
            Dim identity As ColumnInfo = Nothing
            Dim constraints As New List(Of Integer())
            For Each p As Integer() In parts
                If p(1) <= p(0) Then Continue For
                If IsTableConstraint(toks, p(0)) Then
                    constraints.Add(p)
                Else
                    Dim c As ColumnInfo = Column(ctx, toks, p(0), p(1))
                    cols.Add(c)
                    If c.Identity Then identity = c
                End If
            Next
            Dim items As New List(Of String)
            Dim pkForIdentity As String = Nothing
            Dim consSql As New List(Of String)
            For Each p As Integer() In constraints
                Dim kind As String = Nothing, cname As String = Nothing, ccols As List(Of String) = Nothing
                Dim sql As String = TableConstraint(ctx, toks, p(0), p(1), kind, cname, ccols)
                If kind = "PK" AndAlso identity IsNot Nothing Then
                    If ccols.Count = 1 AndAlso String.Equals(ccols(0), identity.Name, StringComparison.OrdinalIgnoreCase) Then
                        pkForIdentity = If(cname, "")
                        Continue For
                    End If
                    ' A primary key that does not cover exactly the identity column becomes
                    ' UNIQUE, because the identity column is SQLite's primary key. SQL Server
                    ' keeps identity an ordinary column and makes the stated key the primary key.
                    sql = sql.Replace("PRIMARY KEY (", "UNIQUE (")
                End If
                If sql <> "" Then consSql.Add(sql)
            Next
            For Each c As ColumnInfo In cols
                If identity IsNot Nothing AndAlso c IsNot identity AndAlso c.IsPk Then
                    For s As Integer = 0 To c.Segments.Count - 1
                        c.Segments(s) = c.Segments(s).Replace("PRIMARY KEY", "UNIQUE")
                    Next
                End If
                items.Add(ColumnSql(c, If(c Is identity AndAlso pkForIdentity <> "", pkForIdentity, Nothing)))
            Next
            items.AddRange(consSql)
            seed = If(identity IsNot Nothing, identity.Seed, 1)
            Return "CREATE " & If(isTemp, "TEMP ", "") & "TABLE " & Lexer.QuoteName(name) & " (" & String.Join(", ", items) & ")"
        End Function

        ' The items (columns and constraints) of a stored CREATE TABLE text.
        Public Function TableItems(ByVal sql As String) As List(Of String)
            Dim toks As List(Of Token) = Lexer.Tokenize(sql)
            Dim open As Integer = toks.FindIndex(Function(t) t.IsOp("("))
            Dim list As New List(Of String)
            If open < 0 Then Return list
            Dim close As Integer = Lexer.MatchParen(toks, open)
            For Each p As Integer() In Lexer.SplitTop(toks, open + 1, close)
                list.Add(Lexer.SourceText(sql, toks, p(0), p(1)))
            Next
            Return list
        End Function

        Private Function ReplaceItems(ByVal sql As String, ByVal items As List(Of String)) As String
            Dim toks As List(Of Token) = Lexer.Tokenize(sql)
            Dim open As Integer = toks.FindIndex(Function(t) t.IsOp("("))
            Dim close As Integer = Lexer.MatchParen(toks, open)
            Return sql.Substring(0, toks(open).Start + 1) & String.Join(", ", items) & sql.Substring(toks(close).Start)
        End Function

        ' A stored column item split in head (name, type) and its constraint segments.
        Private Sub SplitItem(ByVal item As String, ByRef head As String, ByRef segments As List(Of String))
            Dim toks As List(Of Token) = Lexer.Tokenize(item)
            segments = New List(Of String)
            Dim k As Integer = 1
            If k < toks.Count AndAlso toks(k).IsName Then k += 1
            If k < toks.Count AndAlso toks(k).IsOp("(") Then k = Lexer.MatchParen(toks, k) + 1
            head = Lexer.SourceText(item, toks, 0, k)
            Dim s As Integer = k, depth As Integer = 0
            Dim inConstraintHead As Boolean = False
            For q As Integer = k To toks.Count - 1
                Dim t As Token = toks(q)
                If t.IsOp("(") Then depth += 1
                If t.IsOp(")") Then depth -= 1
                If depth <> 0 OrElse q = s Then
                    If q = s AndAlso t.IsWord("CONSTRAINT") Then inConstraintHead = True
                    Continue For
                End If
                If t.Kind = TokKind.Word AndAlso SegmentWords.Contains(t.Value) Then
                    Dim prev As Token = toks(q - 1)
                    If inConstraintHead AndAlso q = s + 2 Then Continue For
                    If t.IsWord("NULL") AndAlso (prev.IsWord("NOT", "SET", "DEFAULT")) Then Continue For
                    If t.IsWord("DEFAULT") AndAlso prev.IsWord("SET") Then Continue For
                    segments.Add(Lexer.SourceText(item, toks, s, q))
                    s = q
                    inConstraintHead = t.IsWord("CONSTRAINT")
                End If
            Next
            If s < toks.Count Then segments.Add(Lexer.SourceText(item, toks, s, toks.Count))
        End Sub

        Private Function ItemName(ByVal item As String) As String
            Dim toks As List(Of Token) = Lexer.Tokenize(item)
            If toks.Count = 0 Then Return ""
            Return toks(0).Value
        End Function

        Private Function SegmentIs(ByVal seg As String, ByVal word As String) As Boolean
            Dim toks As List(Of Token) = Lexer.Tokenize(seg)
            Dim k As Integer = If(toks.Count > 2 AndAlso toks(0).IsWord("CONSTRAINT"), 2, 0)
            Return k < toks.Count AndAlso toks(k).IsWord(word)
        End Function

        Private Function SegmentName(ByVal seg As String) As String
            Dim toks As List(Of Token) = Lexer.Tokenize(seg)
            If toks.Count > 1 AndAlso toks(0).IsWord("CONSTRAINT") Then Return toks(1).Value
            Return Nothing
        End Function
#End Region

#Region " ALTER TABLE "
        ' ALTER TABLE name ...; toks(i) is the name.
        Public Sub AlterTable(ByVal ctx As RewriteContext, ByVal toks As List(Of Token), ByVal i As Integer)
            Dim db As Database = ctx.Db
            Dim isTemp As Boolean
            Dim table As String = TableName(ctx, toks, i, isTemp)
            Dim exact As String = Nothing
            Dim sql As String = db.TableSql(table, exact)
            If sql Is Nothing Then Throw New SqlError(4902, "Cannot find the object """ & table & """ because it does not exist or you do not have permissions.")
            If i < toks.Count AndAlso toks(i).IsWord("WITH") Then i += 2          ' WITH CHECK / WITH NOCHECK
            If i >= toks.Count Then Throw New SqlError(102, "Incorrect syntax near '" & table & "'.", 15)
            Dim op As Token = toks(i)
            i += 1
            ' NOCHECK/CHECK CONSTRAINT, SET, ENABLE and DISABLE do nothing here, so constraints
            ' and triggers stay as they were. SQL Server turns constraint checking or triggers off
            ' and on with these.
            If op.IsWord("NOCHECK") OrElse op.IsWord("CHECK") OrElse op.IsWord("SET") OrElse op.IsWord("ENABLE") OrElse op.IsWord("DISABLE") Then Return
            If op.IsWord("ADD") Then
                If i < toks.Count AndAlso toks(i).IsWord("COLUMN") Then i += 1
                For Each p As Integer() In Lexer.SplitTop(toks, i, toks.Count)
                    If p(1) <= p(0) Then Continue For
                    sql = db.TableSql(table, exact)
                    If IsTableConstraint(toks, p(0)) Then
                        AddConstraint(ctx, toks, p(0), p(1), exact, sql)
                    Else
                        AddColumn(ctx, toks, p(0), p(1), exact, sql)
                    End If
                Next
            ElseIf op.IsWord("DROP") Then
                Dim what As String = "CONSTRAINT"
                If i < toks.Count AndAlso toks(i).IsWord("CONSTRAINT", "COLUMN") Then
                    what = toks(i).Up
                    i += 1
                End If
                If i + 1 < toks.Count AndAlso toks(i).IsWord("IF") AndAlso toks(i + 1).IsWord("EXISTS") Then i += 2
                For Each p As Integer() In Lexer.SplitTop(toks, i, toks.Count)
                    If p(1) <= p(0) Then Continue For
                    Dim n As String = toks(p(0)).Value
                    If what = "COLUMN" Then
                        db.Exec("ALTER TABLE " & Lexer.QuoteName(exact) & " DROP COLUMN " & Lexer.QuoteName(n))
                    Else
                        DropConstraint(db, exact, n)
                    End If
                Next
            ElseIf op.IsWord("ALTER") Then
                If i < toks.Count AndAlso toks(i).IsWord("COLUMN") Then i += 1
                AlterColumn(ctx, toks, i, toks.Count, exact, sql)
            Else
                Throw New SqlError(102, "Incorrect syntax near '" & op.Value & "'.", 15)
            End If
            db.InvalidateSchema()
        End Sub

        Private Sub AddColumn(ByVal ctx As RewriteContext, ByVal toks As List(Of Token), ByVal a As Integer, ByVal b As Integer, ByVal table As String, ByVal sql As String)
            Dim db As Database = ctx.Db
            Dim withValues As Boolean = b - a >= 2 AndAlso toks(b - 1).IsWord("VALUES") AndAlso toks(b - 2).IsWord("WITH")
            If withValues Then b -= 2
            Dim c As ColumnInfo = Column(ctx, toks, a, b)
            If c.Identity Then Throw New SqlError(50000, "The SQL Server stand-in cannot add an IDENTITY column to an existing table (" & table & ").")
            Dim rows As Long = CLng(db.Scalar("SELECT count(*) FROM " & Lexer.QuoteName(table)))
            If c.NotNull AndAlso c.DefaultSql Is Nothing AndAlso rows > 0 Then
                Throw New SqlError(4901, "ALTER TABLE only allows columns to be added that can contain nulls, or have a DEFAULT definition specified. Column '" & c.Name & "' cannot be added to non-empty table '" & table & "' because it does not satisfy these conditions.")
            End If
            db.Exec("ALTER TABLE " & Lexer.QuoteName(table) & " ADD COLUMN " & c.Plain)
            If c.DefaultSql IsNot Nothing AndAlso (c.NotNull OrElse withValues) AndAlso rows > 0 Then
                db.Exec("UPDATE " & Lexer.QuoteName(table) & " SET " & Lexer.QuoteName(c.Name) & " = (" & c.DefaultSql & ")")
            End If
            ' unique keys need an index: made apart from the column text
            Dim keep As New List(Of String)
            For Each seg As String In c.Segments
                If seg.Contains("PRIMARY KEY") OrElse seg.EndsWith("UNIQUE") Then
                    Dim n As String = If(SegmentName(seg), "UQ_" & table & "_" & c.Name)
                    db.Exec("CREATE UNIQUE INDEX " & Lexer.QuoteName(n) & " ON " & Lexer.QuoteName(table) & " (" & Lexer.QuoteName(c.Name) & ")")
                Else
                    keep.Add(seg)
                End If
            Next
            c.Segments = keep
            Dim full As String = ColumnSql(c, Nothing)
            If full <> c.Plain Then
                Dim newSql As String = db.TableSql(table, table)
                Dim items As List(Of String) = TableItems(newSql)
                For k As Integer = 0 To items.Count - 1
                    If String.Equals(ItemName(items(k)), c.Name, StringComparison.OrdinalIgnoreCase) Then items(k) = full
                Next
                db.SetTableSql(table, ReplaceItems(newSql, items))
            End If
        End Sub

        Private Sub AddConstraint(ByVal ctx As RewriteContext, ByVal toks As List(Of Token), ByVal a As Integer, ByVal b As Integer, ByVal table As String, ByVal sql As String)
            Dim db As Database = ctx.Db
            Dim kind As String = Nothing, name As String = Nothing, cols As List(Of String) = Nothing
            Dim csql As String = TableConstraint(ctx, toks, a, b, kind, name, cols)
            If name IsNot Nothing AndAlso Not TypeOf Catalog.ObjectId(ctx, name, Nothing) Is DBNull Then
                Throw New SqlError(2714, "There is already an object named '" & name & "' in the database.")
            End If
            Select Case kind
                Case "D"
                    ' [CONSTRAINT n] DEFAULT value FOR column
                    Dim k As Integer = a
                    While Not toks(k).IsWord("DEFAULT")
                        k += 1
                    End While
                    Dim e As Integer = DefaultEnd(toks, k + 1)
                    Dim dsql As String = New Rewriter(ctx, toks.GetRange(k + 1, e - k - 1)).Run()
                    If e + 1 >= b OrElse Not toks(e).IsWord("FOR") Then Throw New SqlError(102, "Incorrect syntax: DEFAULT ... FOR column expected.", 15)
                    Dim col As String = toks(e + 1).Value
                    Dim items As List(Of String) = TableItems(sql)
                    Dim found As Boolean = False
                    For q As Integer = 0 To items.Count - 1
                        If String.Equals(ItemName(items(q)), col, StringComparison.OrdinalIgnoreCase) AndAlso Not IsTableConstraint(Lexer.Tokenize(items(q)), 0) Then
                            Dim head As String = Nothing, segs As List(Of String) = Nothing
                            SplitItem(items(q), head, segs)
                            segs.RemoveAll(Function(s) SegmentIs(s, "DEFAULT"))
                            segs.Add(If(name IsNot Nothing, "CONSTRAINT " & Lexer.QuoteName(name) & " ", "") & "DEFAULT (" & dsql & ")")
                            items(q) = head & " " & String.Join(" ", segs)
                            found = True
                        End If
                    Next
                    If Not found Then Throw New SqlError(1752, "Column '" & col & "' in table '" & table & "' is invalid for creating a default constraint.")
                    db.SetTableSql(table, ReplaceItems(sql, items))
                Case "PK", "UQ"
                    Dim n As String = If(name, kind & "_" & table & "_" & String.Join("_", cols))
                    ' The key is only a unique index: the columns need not be NOT NULL, and
                    ' several NULLs are allowed. SQL Server refuses a PRIMARY KEY on nullable
                    ' columns, and its UNIQUE constraint allows one NULL.
                    db.Exec("CREATE UNIQUE INDEX " & Lexer.QuoteName(n) & " ON " & Lexer.QuoteName(table) & " (" & QuoteList(cols) & ")")
                Case "F", "C"
                    ' Foreign keys and checks are only written into the stored text, so rows
                    ' already in the table are not tested against them. SQL Server by default
                    ' (WITH CHECK) rejects the new constraint when existing rows break it.
                    Dim items As List(Of String) = TableItems(sql)
                    items.Add(csql)
                    db.SetTableSql(table, ReplaceItems(sql, items))
                Case Else
                    Throw New SqlError(50000, "The SQL Server stand-in cannot add this constraint to " & table & ".")
            End Select
        End Sub

        Private Sub DropConstraint(ByVal db As Database, ByVal table As String, ByVal name As String)
            ' Any index of this name is dropped, including one made by CREATE INDEX or one on
            ' another table. SQL Server's DROP CONSTRAINT accepts only a constraint of this table.
            Dim ix As Object = db.Scalar("SELECT name FROM main.sqlite_master WHERE type = 'index' AND name = @p0 COLLATE NOCASE AND sql IS NOT NULL", name)
            If ix IsNot Nothing AndAlso TypeOf ix IsNot DBNull Then
                db.Exec("DROP INDEX " & Lexer.QuoteName(CStr(ix)))
                Return
            End If
            Dim exact As String = Nothing
            Dim sql As String = db.TableSql(table, exact)
            Dim items As List(Of String) = TableItems(sql)
            Dim done As Boolean = False
            For q As Integer = items.Count - 1 To 0 Step -1
                Dim t As List(Of Token) = Lexer.Tokenize(items(q))
                If t.Count > 2 AndAlso t(0).IsWord("CONSTRAINT") Then
                    If String.Equals(t(1).Value, name, StringComparison.OrdinalIgnoreCase) Then
                        If t(2).IsWord("PRIMARY", "UNIQUE") Then Throw New SqlError(50000, "The SQL Server stand-in cannot drop the key constraint " & name & ".")
                        items.RemoveAt(q)
                        done = True
                    End If
                ElseIf t.Count > 0 Then
                    Dim head As String = Nothing, segs As List(Of String) = Nothing
                    SplitItem(items(q), head, segs)
                    Dim n As Integer = segs.RemoveAll(Function(s) String.Equals(SegmentName(s), name, StringComparison.OrdinalIgnoreCase) AndAlso Not SegmentIs(s, "PRIMARY") AndAlso Not SegmentIs(s, "UNIQUE"))
                    If n > 0 Then
                        items(q) = head & If(segs.Count > 0, " " & String.Join(" ", segs), "")
                        done = True
                    End If
                End If
            Next
            If Not done Then Throw New SqlError(3728, "'" & name & "' is not a constraint.")
            db.SetTableSql(exact, ReplaceItems(sql, items))
        End Sub

        Private Sub AlterColumn(ByVal ctx As RewriteContext, ByVal toks As List(Of Token), ByVal a As Integer, ByVal b As Integer, ByVal table As String, ByVal sql As String)
            Dim db As Database = ctx.Db
            Dim c As ColumnInfo = Column(ctx, toks, a, b)
            Dim items As List(Of String) = TableItems(sql)
            Dim found As Boolean = False
            For q As Integer = 0 To items.Count - 1
                If Not String.Equals(ItemName(items(q)), c.Name, StringComparison.OrdinalIgnoreCase) OrElse IsTableConstraint(Lexer.Tokenize(items(q)), 0) Then Continue For
                If items(q).Contains("AUTOINCREMENT") Then Throw New SqlError(4928, "Cannot alter column '" & c.Name & "' because it is an IDENTITY column.")
                Dim head As String = Nothing, segs As List(Of String) = Nothing
                SplitItem(items(q), head, segs)
                segs.RemoveAll(Function(s) SegmentIs(s, "NOT") OrElse SegmentIs(s, "NULL") OrElse SegmentIs(s, "COLLATE"))
                If c.NotNull Then
                    Dim nulls As Long = CLng(db.Scalar("SELECT count(*) FROM " & Lexer.QuoteName(table) & " WHERE " & Lexer.QuoteName(c.Name) & " IS NULL"))
                    If nulls > 0 Then Throw New SqlError(515, "Cannot insert the value NULL into column '" & c.Name & "', table '" & table & "'; column does not allow nulls. UPDATE fails.")
                End If
                ' Only the stored type text changes; values already in the column are not
                ' converted. SQL Server converts them to the new type and fails when one does not
                ' fit.
                items(q) = c.Plain & If(c.NotNull, " NOT NULL", "") & If(segs.Count > 0, " " & String.Join(" ", segs), "")
                found = True
            Next
            If Not found Then Throw New SqlError(4924, "ALTER TABLE ALTER COLUMN failed because column '" & c.Name & "' does not exist in table '" & table & "'.")
            db.SetTableSql(table, ReplaceItems(sql, items))
        End Sub
#End Region

#Region " CREATE INDEX "
        ' CREATE [UNIQUE] [CLUSTERED|NONCLUSTERED] INDEX n ON t (cols) [INCLUDE (...)] [WHERE ...] [WITH (...)] [ON ...]
        Public Function CreateIndex(ByVal ctx As RewriteContext, ByVal toks As List(Of Token), ByVal unique As Boolean, ByVal i As Integer) As String
            Dim name As String = toks(i).Value
            i += 1
            If Not toks(i).IsWord("ON") Then Throw New SqlError(102, "Incorrect syntax near '" & toks(i).Value & "'.", 15)
            i += 1
            Dim isTemp As Boolean
            Dim table As String = TableName(ctx, toks, i, isTemp)
            Dim close As Integer = Lexer.MatchParen(toks, i)
            Dim cols As New List(Of String)
            For Each p As Integer() In Lexer.SplitTop(toks, i + 1, close)
                Dim s As String = Lexer.QuoteName(toks(p(0)).Value)
                If p(1) - p(0) > 1 AndAlso toks(p(1) - 1).IsWord("ASC", "DESC") Then s &= " " & toks(p(1) - 1).Up
                cols.Add(s)
            Next
            Dim k As Integer = close + 1
            Dim where As String = ""
            While k < toks.Count
                If toks(k).IsWord("INCLUDE") OrElse toks(k).IsWord("WITH") Then
                    k = Lexer.MatchParen(toks, k + 1) + 1
                ElseIf toks(k).IsWord("WHERE") Then
                    Dim e As Integer = k + 1
                    While e < toks.Count AndAlso Not toks(e).IsWord("WITH", "ON")
                        e += 1
                    End While
                    where = " WHERE " & New Rewriter(ctx, toks.GetRange(k + 1, e - k - 1)).Run()
                    k = e
                Else
                    k += 1
                End If
            End While
            ' SQLite index names are unique in the whole database, so the same index name on two
            ' tables fails here. SQL Server allows that.
            Return "CREATE " & If(unique, "UNIQUE ", "") & "INDEX " & Lexer.QuoteName(name) & " ON " & Lexer.QuoteName(table) & " (" & String.Join(", ", cols) & ")" & where
        End Function
#End Region

    End Module

End Namespace
