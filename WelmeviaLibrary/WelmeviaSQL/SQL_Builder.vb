Namespace WelmeviaSQL

    ''' <summary>
    ''' Builds the INSERT / UPDATE / DELETE / SELECT commands of the table classes.
    ''' Each function returns a SqlCommand without Connection or Transaction; the caller sets them and runs it.
    ''' A value that starts with Sql_Keyword is an SQL expression (e.g. GETDATE()) and is written inline.
    ''' </summary>
    Public Module SQL_Builder

#Region " Constants "
        ''' <summary>
        ''' A value such as "&lt;&lt;Sql_Keyword&gt;&gt; GETDATE()" is matched after leading blanks
        ''' are trimmed and without regard to case. ValueText then writes GETDATE() into the SQL and
        ''' adds no parameter for it.
        ''' </summary>
        Public Const Sql_Keyword As String = "<<Sql_Keyword>>"
        ' Prefix of the SET parameters of Build_Update_Command, so they never meet the WHERE
        ' parameters (@RowID, @GN_Company_ID, ...) that the caller adds after the call.
        Private Const UpdateParamPrefix As String = "New_"
#End Region

#Region " Build_Insert_Command "
        Public Function Build_Insert_Command(ByVal Insert_Into As String _
                                           , ByVal Select_Column_Names() As Object _
                                           , ByVal New_Values() As Object) As SqlCommand
            Dim Cmd_ As New SqlCommand
            Dim Cols_ As New StringBuilder
            Dim Vals_ As New StringBuilder
            ' Holds the lower-cased parameter names already given to this command. ValueText reads
            ' and extends it, so two columns that clean to the same name still get distinct
            ' parameters.
            Dim Used_ As New List(Of String)

            For i As Integer = 0 To Select_Column_Names.Length - 1
                If i > 0 Then
                    Cols_.Append(", ")
                    Vals_.Append(", ")
                End If
                Cols_.Append(ColumnText(Select_Column_Names(i)))
                Vals_.Append(ValueText(Cmd_, "", Select_Column_Names(i), GetValue(New_Values, i), Used_))
            Next

            Cmd_.CommandType = CommandType.Text
            Cmd_.CommandText = "INSERT INTO " & Insert_Into & " (" & Cols_.ToString & ") VALUES (" & Vals_.ToString & ")"
            Return Cmd_
        End Function
#End Region

#Region " Build_Update_Command "
        Public Function Build_Update_Command(ByVal UpdateTable_Name As String _
                                           , ByVal Select_Column_Names() As Object _
                                           , ByVal New_Values() As Object _
                                           , ByVal Where_Statement As String) As SqlCommand
            Dim Cmd_ As New SqlCommand
            Dim Set_ As New StringBuilder
            Dim Used_ As New List(Of String)

            For i As Integer = 0 To Select_Column_Names.Length - 1
                If i > 0 Then Set_.Append(", ")
                Set_.Append(ColumnText(Select_Column_Names(i)))
                Set_.Append(" = ")
                Set_.Append(ValueText(Cmd_, UpdateParamPrefix, Select_Column_Names(i), GetValue(New_Values, i), Used_))
            Next

            Cmd_.CommandType = CommandType.Text
            Cmd_.CommandText = "UPDATE " & UpdateTable_Name & " SET " & Set_.ToString & WhereText(Where_Statement)
            Return Cmd_
        End Function
#End Region

#Region " Build_Delete_Command "
        Public Function Build_Delete_Command(ByVal DeleteFrom_Table As String _
                                           , ByVal Select_Column_Names() As Object _
                                           , ByVal New_Values() As Object) As SqlCommand
            Dim Cmd_ As New SqlCommand
            Dim Where_ As New StringBuilder
            Dim Used_ As New List(Of String)

            For i As Integer = 0 To Select_Column_Names.Length - 1
                If i > 0 Then Where_.Append(" AND ")
                Dim Value_ As Object = GetValue(New_Values, i)
                ' A null is written as IS NULL because a comparison with NULL is never true in
                ' SQL, so "= @param" bound to DBNull would match no row.
                If IsNullValue(Value_) Then
                    Where_.Append("(" & ColumnText(Select_Column_Names(i)) & " IS NULL)")
                Else
                    Where_.Append("(" & ColumnText(Select_Column_Names(i)) & " = " & ValueText(Cmd_, "", Select_Column_Names(i), Value_, Used_) & ")")
                End If
            Next

            Cmd_.CommandType = CommandType.Text
            Cmd_.CommandText = "DELETE FROM " & DeleteFrom_Table & WhereText(Where_.ToString)
            Return Cmd_
        End Function
#End Region

#Region " Build_SelectAll_Command "
        ''' <summary>
        ''' Where_Statement goes into the SQL as written; without one, every row is selected.
        ''' </summary>
        Public Function Build_SelectAll_Command(ByVal Table_Name As String _
                                              , ByVal Where_Statement As String) As SqlCommand
            Dim Cmd_ As New SqlCommand
            Cmd_.CommandType = CommandType.Text
            Cmd_.CommandText = "SELECT * FROM " & Table_Name & WhereText(Where_Statement)
            Return Cmd_
        End Function
#End Region

#Region " Helpers "
        Private Function GetValue(ByVal Values_() As Object, ByVal Index_ As Integer) As Object
            ' Also thrown when Values_ is Nothing, but only once a column is read: with zero
            ' columns the builders never call this.
            If Values_ Is Nothing OrElse Index_ > Values_.Length - 1 Then
                Throw New ArgumentException("تعداد مقادیر با تعداد ستون ها برابر نیست")
            End If
            Return Values_(Index_)
        End Function

        Private Function IsNullValue(ByVal Value_ As Object) As Boolean
            Return Value_ Is Nothing OrElse TypeOf Value_ Is DBNull
        End Function

        Private Function IsSqlKeyword(ByVal Value_ As Object) As Boolean
            Return TypeOf Value_ Is String AndAlso CStr(Value_).TrimStart().StartsWith(Sql_Keyword, StringComparison.OrdinalIgnoreCase)
        End Function

        Private Function WhereText(ByVal Where_ As String) As String
            ' A Nothing or all-blank condition adds nothing, so callers pass the condition alone,
            ' without the WHERE keyword.
            If Where_ Is Nothing OrElse Where_.Trim = "" Then Return ""
            Return " WHERE " & Where_
        End Function

        ' Column names are bracketed unless the caller already wrote an expression or a bracketed name.
        Private Function ColumnText(ByVal Column_ As Object) As String
            Dim Name_ As String = CStr(Column_).Trim
            ' Examples: "Name" becomes [Name]. "[Name]", "t.Name", "ISNULL(a,0)" and "Full Name"
            ' are kept as given, since a leading bracket, dot, parenthesis or blank is taken as an
            ' already written name or expression.
            If Name_.StartsWith("[") OrElse Name_.IndexOfAny(New Char() {"."c, "("c, " "c}) >= 0 Then Return Name_
            Return "[" & Name_ & "]"
        End Function

        ' Returns the text that stands for the value in the SQL: the inline expression of a Sql_Keyword
        ' value, or a parameter name (the parameter is added to the command).
        Private Function ValueText(ByVal Cmd_ As SqlCommand, ByVal Prefix_ As String, ByVal Column_ As Object _
                                 , ByVal Value_ As Object, ByVal Used_ As List(Of String)) As String
            ' The marker and the blanks around the expression are cut off, so "  <<Sql_Keyword>>
            ' NEWID() " yields NEWID().
            If IsSqlKeyword(Value_) Then
                Return CStr(Value_).TrimStart().Substring(Sql_Keyword.Length).Trim
            End If

            Dim Name_ As New StringBuilder("@" & Prefix_)
            ' Only the letters, digits and underscores of the column text are kept. "[Order Date]"
            ' gives @OrderDate, or @New_OrderDate in an UPDATE. Char.IsLetterOrDigit is
            ' Unicode-aware, so Persian letters are kept too.
            For Each c As Char In CStr(Column_)
                If Char.IsLetterOrDigit(c) OrElse c = "_"c Then Name_.Append(c)
            Next
            Dim ParamName_ As String = Name_.ToString
            Dim n As Integer = 1
            ' Names are compared lower-cased because SQL Server parameter names ignore case. A
            ' repeat gets _2, then _3, so "Name" and "[Name]" in one call give @Name and @Name_2.
            While Used_.Contains(ParamName_.ToLowerInvariant)
                n += 1
                ParamName_ = Name_.ToString & "_" & n.ToString
            End While
            Used_.Add(ParamName_.ToLowerInvariant)

            Dim Param_ As SqlParameter
            ' A null is sent as DBNull.Value, since a parameter whose Value is Nothing is not sent
            ' to the server at all.
            If IsNullValue(Value_) Then
                Param_ = New SqlParameter(ParamName_, DBNull.Value)
            ElseIf TypeOf Value_ Is Byte() Then
                ' A size of -1 means VARBINARY(MAX), so a byte array of any length fits the
                ' parameter.
                Param_ = New SqlParameter(ParamName_, SqlDbType.VarBinary, -1)
                Param_.Value = Value_
            Else
                ' For any other value, SqlParameter infers the SQL type from the .NET type; for
                ' example, a String becomes NVarChar.
                Param_ = New SqlParameter(ParamName_, Value_)
            End If
            Cmd_.Parameters.Add(Param_)
            Return ParamName_
        End Function
#End Region

    End Module

End Namespace
