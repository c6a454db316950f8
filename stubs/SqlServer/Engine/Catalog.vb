' Stands in for Microsoft SQL Server: OBJECT_ID over the SQLite schema (tables, views, named constraints, #temp tables).

Namespace Engine

    Public Module Catalog

        ' OBJECT_ID(name [, type]): an id (the table's row in sqlite_master, as in the sysobjects view), or DBNull.
        Public Function ObjectId(ByVal ctx As RewriteContext, ByVal name As String, ByVal type As String) As Object
            Dim db As Database = ctx.Db
            Dim n As String = name.Trim
            Dim typ As String = If(type, "").Trim.ToUpperInvariant
            ' #temp tables: tempdb..#t
            Dim hash As Integer = n.IndexOf("#"c)
            If hash >= 0 Then
                Dim tname As String = ctx.Session.TempName(Rewriter.StripSchema(n.Substring(hash)))
                Dim r As Object = db.Scalar("SELECT rowid FROM temp.sqlite_master WHERE type = 'table' AND name = @p0 COLLATE NOCASE", tname)
                If r Is Nothing OrElse TypeOf r Is DBNull Then Return DBNull.Value
                Return -CLng(r)
            End If
            n = Rewriter.StripSchema(n)
            ' tables and views
            For Each row As Object() In db.Rows("SELECT rowid, type FROM main.sqlite_master WHERE type IN ('table','view') AND name = @p0 COLLATE NOCASE", n)
                Dim t As String = If(CStr(row(1)) = "table", "U", "V")
                If typ = "" OrElse typ = t Then Return CLng(row(0))
                Return DBNull.Value
            Next
            ' unique indexes made for constraints (ALTER TABLE ADD CONSTRAINT ... UNIQUE / PRIMARY KEY)
            If typ = "" OrElse typ = "UQ" OrElse typ = "PK" Then
                Dim r As Object = db.Scalar("SELECT rowid FROM main.sqlite_master WHERE type = 'index' AND name = @p0 COLLATE NOCASE AND sql IS NOT NULL", n)
                If r IsNot Nothing AndAlso TypeOf r IsNot DBNull Then Return 1000000L + CLng(r)
            End If
            ' named constraints inside CREATE TABLE texts
            For Each row As Object() In db.Rows("SELECT rowid, sql FROM main.sqlite_master WHERE type = 'table' AND sql IS NOT NULL")
                Dim sql As String = CStr(row(1))
                If sql.IndexOf(n, StringComparison.OrdinalIgnoreCase) < 0 Then Continue For
                Dim toks As List(Of Token) = Lexer.Tokenize(sql)
                For k As Integer = 0 To toks.Count - 3
                    If toks(k).IsWord("CONSTRAINT") AndAlso String.Equals(toks(k + 1).Value, n, StringComparison.OrdinalIgnoreCase) Then
                        Dim kind As String = "C"
                        Select Case toks(k + 2).Up
                            Case "PRIMARY" : kind = "PK"
                            Case "UNIQUE" : kind = "UQ"
                            Case "FOREIGN", "REFERENCES" : kind = "F"
                            Case "DEFAULT" : kind = "D"
                            Case "CHECK" : kind = "C"
                        End Select
                        ' Constraint ids mix the table's rowid with the token position, so editing
                        ' the table's text can change them, and all ids come back as Long. SQL
                        ' Server's OBJECT_ID returns int and keeps an object's id for its whole
                        ' life.
                        If typ = "" OrElse typ = kind Then Return 1000000L * 2 + CLng(row(0)) * 100 + k Mod 100
                        Return DBNull.Value
                    End If
                Next
            Next
            Return DBNull.Value
        End Function

    End Module

End Namespace
