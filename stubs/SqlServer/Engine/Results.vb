' Stands in for Microsoft SQL Server: result sets typed as SQL Server would type them (from the declared column
' types, from the query's CAST/CONVERT/aggregates, else from the values), and the sink the protocol writes them to.
Imports System.Globalization

Namespace Engine

    Public Enum ColKind
        Int1
        Int2
        Int4
        Int8
        Bit
        Float
        Dec
        DateTime
        Guid
        NVarChar
        VarBinary
    End Enum

    Public Class ResultColumn
        Public Name As String
        Public Kind As ColKind
        Public Prec As Byte = 18
        Public Scale As Byte = 0
        Public IsMax As Boolean
    End Class

    Public Class ResultSet
        Public ReadOnly Columns As New List(Of ResultColumn)
        Public ReadOnly Rows As New List(Of Object())     ' .NET values of the column kinds, or DBNull
    End Class

    ' Where the executor writes what a batch gives (the TDS connection writes tokens).
    Public Interface IResultSink
        Sub Result(ByVal rs As ResultSet)
        Sub Done(ByVal curCmd As Integer, ByVal count As Long, ByVal hasCount As Boolean, ByVal isError As Boolean)
        Sub [Error](ByVal e As SqlError)
        Sub Info(ByVal message As String)
        Sub TranBegin(ByVal descriptor As Long)
        Sub TranEnd(ByVal committed As Boolean, ByVal descriptor As Long)
        Sub DatabaseChanged(ByVal newDb As String, ByVal oldDb As String)
    End Interface

    Public Module ResultBuilder

        Public Const CmdSelect As Integer = &HC1
        Public Const CmdInsert As Integer = &HC3
        Public Const CmdDelete As Integer = &HC4
        Public Const CmdUpdate As Integer = &HC5

        ' Types each column and converts its values.
        Public Function Build(ByVal names As List(Of String), ByVal decl As List(Of String), ByVal rows As List(Of Object()),
                              ByVal positional As List(Of SelectItem), ByVal byName As Dictionary(Of String, TypeSpec)) As ResultSet
            Dim rs As New ResultSet
            Dim n As Integer = names.Count
            Dim usePos As Boolean = positional IsNot Nothing AndAlso positional.Count = n AndAlso Not positional.Any(Function(p) p.IsStar)
            Dim converted(n - 1)() As Object
            For c As Integer = 0 To n - 1
                Dim t As TypeSpec = TypeSpec.Parse(decl(c))
                ' INTEGER is an identity column: its SQL Server type comes from the query's hints
                Dim identity As Boolean = String.Equals(decl(c), "INTEGER", StringComparison.OrdinalIgnoreCase)
                If t Is Nothing OrElse identity Then
                    Dim h As TypeSpec = Nothing
                    If usePos Then h = positional(c).Type
                    If h Is Nothing AndAlso byName IsNot Nothing AndAlso names(c) <> "" Then byName.TryGetValue(names(c), h)
                    If h IsNot Nothing AndAlso (Not identity OrElse h.IsInteger OrElse h.IsExact) Then t = h
                End If
                Dim col As New ResultColumn With {.Name = ColumnName(names(c), If(usePos, positional(c).Alias, ""))}
                Dim vals(rows.Count - 1) As Object
                Dim ok As Boolean = False
                If t IsNot Nothing Then
                    SetKind(col, t)
                    ok = ConvertAll(col, rows, c, vals)
                End If
                If Not ok Then
                    InferKind(col, rows, c)
                    If Not ConvertAll(col, rows, c, vals) Then
                        col.Kind = ColKind.NVarChar
                        ConvertAll(col, rows, c, vals)
                    End If
                End If
                ' SQL Server reports nvarchar(max) from the declared type. Here a column counts as
                ' max only when one of its returned strings exceeds 4000 characters, so the same
                ' query can report different metadata for different data.
                If col.Kind = ColKind.NVarChar Then col.IsMax = vals.Any(Function(v) TypeOf v Is String AndAlso CStr(v).Length > 4000)
                rs.Columns.Add(col)
                converted(c) = vals
            Next
            For r As Integer = 0 To rows.Count - 1
                Dim row(n - 1) As Object
                For c As Integer = 0 To n - 1
                    row(c) = converted(c)(r)
                Next
                rs.Rows.Add(row)
            Next
            Return rs
        End Function

        ' SQL Server names expression columns "" (the DataTable then says Column1...).
        Private Function ColumnName(ByVal sqliteName As String, ByVal [alias] As String) As String
            If Not String.IsNullOrEmpty([alias]) Then Return [alias]
            If String.IsNullOrEmpty(sqliteName) Then Return ""
            If sqliteName.All(Function(ch) Char.IsLetterOrDigit(ch) OrElse ch = "_"c OrElse ch = "#"c OrElse ch = "$"c OrElse ch = "@"c OrElse ch = " "c) AndAlso Not sqliteName.All(Function(ch) Char.IsDigit(ch)) AndAlso Not sqliteName.StartsWith("@") Then
                Return sqliteName
            End If
            Return ""
        End Function

        Private Sub SetKind(ByVal col As ResultColumn, ByVal t As TypeSpec)
            Select Case t.Name
                Case "tinyint" : col.Kind = ColKind.Int1
                Case "smallint" : col.Kind = ColKind.Int2
                Case "int" : col.Kind = ColKind.Int4
                Case "bigint" : col.Kind = ColKind.Int8
                Case "bit" : col.Kind = ColKind.Bit
                ' real goes out as an 8-byte float here, while SQL Server reports real as a 4-byte
                ' type.
                Case "float", "real" : col.Kind = ColKind.Float
                ' The money types go out as decimal here, whereas SQL Server reports them as money
                ' or smallmoney.
                Case "decimal", "numeric", "money", "smallmoney"
                    col.Kind = ColKind.Dec
                    col.Prec = CByte(Math.Min(38, Math.Max(1, t.Prec)))
                    col.Scale = CByte(Math.Min(CInt(col.Prec), Math.Max(0, t.Scale)))
                ' Every date and time type collapses to datetime here, whereas SQL Server reports
                ' date, datetime2, datetimeoffset and smalldatetime as distinct types, and
                ' datetimeoffset keeps its offset.
                Case "datetime", "smalldatetime", "date", "datetime2", "datetimeoffset" : col.Kind = ColKind.DateTime
                Case "uniqueidentifier" : col.Kind = ColKind.Guid
                Case "binary", "varbinary", "image", "timestamp", "rowversion" : col.Kind = ColKind.VarBinary
                Case Else : col.Kind = ColKind.NVarChar
            End Select
        End Sub

        Private Sub InferKind(ByVal col As ResultColumn, ByVal rows As List(Of Object()), ByVal c As Integer)
            Dim longs As Integer = 0, dbls As Integer = 0, strs As Integer = 0, blobs As Integer = 0, nonNull As Integer = 0
            Dim big As Boolean = False, guids As Boolean = True, dates As Boolean = True
            For Each r As Object() In rows
                Dim v As Object = r(c)
                If v Is Nothing OrElse TypeOf v Is DBNull Then Continue For
                nonNull += 1
                If TypeOf v Is Long Then
                    longs += 1
                    If CLng(v) > Integer.MaxValue OrElse CLng(v) < Integer.MinValue Then big = True
                ElseIf TypeOf v Is Double Then
                    dbls += 1
                ElseIf TypeOf v Is String Then
                    strs += 1
                    If Not LooksGuid(CStr(v)) Then guids = False
                    If Not LooksDate(CStr(v)) Then dates = False
                ElseIf TypeOf v Is Byte() Then
                    blobs += 1
                Else
                    strs += 1 : guids = False : dates = False
                End If
            Next
            col.Scale = 0
            If nonNull = 0 Then
                col.Kind = ColKind.Int4
            ElseIf longs = nonNull Then
                col.Kind = If(big, ColKind.Int8, ColKind.Int4)
            ElseIf longs + dbls = nonNull Then
                col.Kind = ColKind.Float
            ElseIf strs = nonNull AndAlso guids Then
                col.Kind = ColKind.Guid
            ElseIf strs = nonNull AndAlso dates Then
                col.Kind = ColKind.DateTime
            ElseIf blobs = nonNull Then
                col.Kind = ColKind.VarBinary
            Else
                col.Kind = ColKind.NVarChar
            End If
        End Sub

        Private Function ConvertAll(ByVal col As ResultColumn, ByVal rows As List(Of Object()), ByVal c As Integer, ByVal vals() As Object) As Boolean
            For r As Integer = 0 To rows.Count - 1
                Dim v As Object = rows(r)(c)
                If v Is Nothing OrElse TypeOf v Is DBNull Then
                    vals(r) = DBNull.Value
                    Continue For
                End If
                Dim o As Object = Nothing
                If Not ConvertOne(col, v, o) Then Return False
                vals(r) = o
            Next
            Return True
        End Function

        Private Function ConvertOne(ByVal col As ResultColumn, ByVal v As Object, ByRef o As Object) As Boolean
            Select Case col.Kind
                Case ColKind.Int1, ColKind.Int2, ColKind.Int4, ColKind.Int8
                    Dim l As Long
                    If TypeOf v Is Long Then
                        l = CLng(v)
                    ElseIf TypeOf v Is Double AndAlso CDbl(v) = Math.Truncate(CDbl(v)) AndAlso Math.Abs(CDbl(v)) < 9.2E+18 Then
                        l = CLng(v)
                    ElseIf TypeOf v Is String AndAlso Long.TryParse(CStr(v).Trim, NumberStyles.Integer, Inv, l) Then
                    Else
                        Return False
                    End If
                    Select Case col.Kind
                        Case ColKind.Int1
                            If l < Byte.MinValue OrElse l > Byte.MaxValue Then Return False
                            o = CByte(l)
                        Case ColKind.Int2
                            If l < Short.MinValue OrElse l > Short.MaxValue Then Return False
                            o = CShort(l)
                        Case ColKind.Int4
                            If l < Integer.MinValue OrElse l > Integer.MaxValue Then Return False
                            o = CInt(l)
                        Case Else
                            o = l
                    End Select
                    Return True
                Case ColKind.Bit
                    Dim b As Boolean
                    If Not TryBool(v, b) Then Return False
                    o = b
                    Return True
                Case ColKind.Float
                    Dim d As Double
                    If Not TryNumber(v, d) Then Return False
                    o = d
                    Return True
                Case ColKind.Dec
                    Dim d As Decimal
                    If Not TryDecimal(v, d) Then Return False
                    d = Math.Round(d, Math.Min(CInt(col.Scale), 28), MidpointRounding.AwayFromZero)
                    ' SQL Server never returns a decimal outside its declared precision, but here
                    ' an oversized value widens the column to precision 38. For example, 12345.6
                    ' in a decimal(5,1) column exceeds 10^(5-1) = 10000, so Prec becomes 38.
                    If Math.Abs(d) >= CDec(Math.Pow(10, Math.Min(28, col.Prec - col.Scale))) Then
                        col.Prec = 38
                    End If
                    o = d
                    Return True
                Case ColKind.DateTime
                    Dim d As DateTime
                    If Not TryDate(v, d) Then Return False
                    ' The 1753 floor fits datetime, but SQL Server's date and datetime2 accept
                    ' years from 1. Since those types map to DateTime here, an earlier value
                    ' fails, and the column is then typed from its values instead.
                    If d.Year < 1753 Then Return False
                    o = d
                    Return True
                Case ColKind.Guid
                    Dim g As Guid
                    If TypeOf v Is Byte() AndAlso DirectCast(v, Byte()).Length = 16 Then o = New Guid(DirectCast(v, Byte())) : Return True
                    If TypeOf v Is String AndAlso Guid.TryParse(CStr(v), g) Then o = g : Return True
                    Return False
                Case ColKind.VarBinary
                    If TypeOf v Is Byte() Then o = v : Return True
                    Return False
                Case Else
                    o = AsText(v)
                    Return True
            End Select
        End Function

    End Module

End Namespace
