' Builds a pivot-style summary report from the base query Main_Select. It first assembles one
' T-SQL statement that wraps Main_Select as derived table V, selects the row and column fields by
' caption, adds one aggregate per data field plus a total count, and turns the filter tables into
' WHERE conditions (raw values) and HAVING conditions (aggregates). The flat grouped result goes
' into dtBI_01. When column fields exist, it is reshaped into dtBI, with one row per distinct
' row-field combination and one decimal column per distinct column-field combination and data
' field, each cell looked up in dtBI_01. The layout tables (dtColumns_Rows, dtColumns_Columns,
' dtColumns_Data, dtColumns_Filter and their BasicFilter/AdvancedFilter companions) and
' Main_Select must be filled before the call; the grid and chart are refreshed last.
Imports PrilaLia.PublicClass
Imports PrilaLia.PublicVariables

Imports PrilaLia.SharedStr
Imports PrilaLia.SharedIcon
Imports PrilaLia.SharedSettings

Imports PrilaLia.SharedFlds

Imports WelmeviaLibrary
Imports WelmeviaLibrary.Msg
Imports WelmeviaLibrary.WelmeviaValidation.Validating
Imports System.Data.SqlClient
Imports Janus.Windows.GridEX


Partial Public Class FrmBI
    Inherits System.Windows.Forms.Form


#Region "Create_Main_Select"

    ''' <summary>
    ''' Returns True only when the query, the optional pivot and the display refresh all finish; any
    ''' exception is shown through Msg.Err and leaves the result False. Every field is addressed in
    ''' SQL by its FieldCaption inside brackets, so Main_Select must expose columns named exactly by
    ''' those captions.
    ''' </summary>
    Friend Function Create_Main_Select() As Boolean

        Dim blnResult As Boolean = False


        Try

            Dim strMainSelect As String = ""
            ' TOP with this very large count puts no practical limit on the number of rows
            ' returned.
            strMainSelect &= "SELECT  TOP(999999999)    " & vbCrLf

            ' Row fields are listed before column fields. Each separator is written before every
            ' item after the first, so the list never starts or ends with a comma.
            For intRow As Integer = 0 To dtColumns_Rows.Rows.Count - 1

                Dim strRowCaptionName As String = GetStringValue(dtColumns_Rows.Rows(intRow)("FieldCaption"), "")

                If (intRow > 0) Then
                    strMainSelect &= ", "
                End If

                ' ISNULL replaces NULL in the output, and the alias keeps the caption as the
                ' result column name. The pivot step and the ORDER BY below both find the column
                ' by that name.
                strMainSelect &= "ISNULL(V.[" & strRowCaptionName & "],'') AS [" & strRowCaptionName & "] " & vbCrLf
            Next

            ' The joining comma is needed only when both lists are non-empty. For example, two row
            ' fields and one column field give "r1, r2, c1"; with no row fields the column list
            ' follows SELECT directly.
            If ((dtColumns_Rows.Rows.Count > 0) And (dtColumns_Columns.Rows.Count > 0)) Then
                strMainSelect &= ", "
            End If

            For intRow As Integer = 0 To dtColumns_Columns.Rows.Count - 1

                Dim strColumnCaptionName As String = GetStringValue(dtColumns_Columns.Rows(intRow)("FieldCaption"), "")

                If (intRow > 0) Then
                    strMainSelect &= ", "
                End If

                strMainSelect &= "ISNULL(V.[" & strColumnCaptionName & "],'') AS [" & strColumnCaptionName & "] " & vbCrLf
            Next


            ' Aggregates are emitted only when at least one row or column field exists, so the
            ' leading comma always follows a grouping column. With no grouping fields, the data
            ' fields are skipped and the query returns only COUNT(*).
            If ((dtColumns_Rows.Rows.Count > 0 Or dtColumns_Columns.Rows.Count > 0) And (dtColumns_Data.Rows.Count > 0)) Then
                strMainSelect &= ", "

                For intData_Row As Integer = 0 To dtColumns_Data.Rows.Count - 1

                    Dim strDataCaptionName As String = GetStringValue(dtColumns_Data.Rows(intData_Row)("FieldCaption"), "")
                    Dim strDataAggrFuncName As String = GetStringValue(dtColumns_Data.Rows(intData_Row)("AggregateFunction"), "")

                    Dim strDataAggrFunc_Caption As String = "جمع"

                    Select Case strDataAggrFuncName
                        Case "SUM"
                            strDataAggrFunc_Caption = "جمع"
                        Case "COUNT"
                            strDataAggrFunc_Caption = "تعداد"
                        Case "AVG"
                            strDataAggrFunc_Caption = "میانگین"
                        Case "MAX"
                            strDataAggrFunc_Caption = "بزرگترین مقدار"
                        Case "MIN"
                            strDataAggrFunc_Caption = "کوچکترین مقدار"
                    End Select

                    If (intData_Row > 0) Then
                        strMainSelect &= ", "
                    End If

                    ' The function name is placed into the SQL verbatim, so it must be a valid SQL
                    ' aggregate. For example, AggregateFunction "AVG" and FieldCaption "Price"
                    ' produce "AVG(V.[Price]) AS [میانگین Price]".
                    strMainSelect &= strDataAggrFuncName & "(V.[" & strDataCaptionName & "]) AS [" & strDataAggrFunc_Caption & " " & strDataCaptionName & "] " & vbCrLf

                Next

            End If


            ' COUNT(*) is always selected. It needs a preceding comma whenever any grouping column
            ' was written, which also covers the case where data aggregates were written last.
            If (dtColumns_Rows.Rows.Count > 0) Or (dtColumns_Columns.Rows.Count > 0) Then
                strMainSelect &= ", "
            End If

            ' This fixed count column is distinct from a data field using COUNT, whose alias
            ' always carries the field caption after the count caption.
            strMainSelect &= "COUNT(*) AS [تعداد] " & vbCrLf
            strMainSelect &= "FROM" & vbCrLf
            strMainSelect &= "(" & vbCrLf


            ' Main_Select is embedded as the derived table V, so it must be a SELECT that SQL
            ' Server accepts as a subquery.
            strMainSelect &= Main_Select & vbCrLf

            strMainSelect &= ")V" & vbCrLf
            ' Starting with an always-true condition lets every filter below append "AND ..."
            ' without tracking whether it is the first one.
            strMainSelect &= "WHERE (1=1) " & vbCrLf


            ' Applies the filter-only fields. FilterTypeIndex 1 is a basic value list and 2 is an
            ' advanced comparison; any other value, including the -1 default for a missing index,
            ' adds no condition.
            For intFilter As Integer = 0 To dtColumns_Filter.Rows.Count - 1

                Dim strFilterCaption As String = GetStringValue(dtColumns_Filter.Rows(intFilter)("FieldCaption"), "")
                Dim strFilterFieldName As String = GetStringValue(dtColumns_Filter.Rows(intFilter)("FieldName"), "")
                ' The helper's decimal result is narrowed to Integer by the implicit conversion on
                ' assignment.
                Dim intFilterTypeIndex As Integer = GetNumericValue(dtColumns_Filter.Rows(intFilter)("FilterTypeIndex"), -1D)
                Select Case intFilterTypeIndex

                    Case 1
                        'Basic Filtering
                        Dim strFilterValues As String = ""

                        ' Collects every basic-filter row whose FieldName matches this field,
                        ' although the SQL condition uses the caption. Each value has its quotes
                        ' doubled and is wrapped as a Unicode literal; for example, O'Hara and X
                        ' become N'O''Hara', N'X'.
                        For intFilter_BasicFilter As Integer = 0 To dtColumns_Filter_BasicFilter.Rows.Count - 1
                            Dim strFilter_BasicFieldName As String = GetStringValue(dtColumns_Filter_BasicFilter.Rows(intFilter_BasicFilter)("FieldName"), "")
                            Dim strFilter_BasicFilterValue As String = GetStringValue(dtColumns_Filter_BasicFilter.Rows(intFilter_BasicFilter)("FilterValue"), "")

                            If (strFilterFieldName = strFilter_BasicFieldName) Then
                                If (strFilterValues.Trim.Length > 0) Then
                                    strFilterValues &= ", "
                                End If
                                strFilterValues &= "N'" & strFilter_BasicFilterValue.Replace("'", "''") & "'"
                            End If
                        Next

                        ' When no values are chosen, no condition is added, so the field stays
                        ' unfiltered rather than matching nothing.
                        If (strFilterValues.Trim.Length > 0) Then
                            strMainSelect &= "AND (ISNULL(V.[" & strFilterCaption & "],'') IN (" & strFilterValues & ") ) " & vbCrLf
                        End If

                    Case 2
                        'Advanced Filtering
                        Dim strAdvFilter_Where As String = " FieldName = '" & strFilterFieldName & "' "
                        ' The DataTable.Select expression finds this field's advanced-filter row;
                        ' when several rows match, only the first is used.
                        If (dtColumns_Filter_AdvancedFilter.Select(strAdvFilter_Where).Count > 0) Then
                            Dim dr As DataRow = dtColumns_Filter_AdvancedFilter.Select(strAdvFilter_Where)(0)

                            ' A missing ConditionType defaults to 0 before it is cast to the enum.
                            Dim intConditionTypeIndex As AdvancedFilterConditionType = GetNumericValue(dr("ConditionType"), 0D)
                            ' Both values are trimmed and have their quotes doubled before being
                            ' placed inside N'...' literals. FilterValue2 is used only by the
                            ' BETWEEN case.
                            Dim strFilterValue1 As String = GetStringValue(dr("FilterValue1"), "").Trim.Replace("'", "''")
                            Dim strFilterValue2 As String = GetStringValue(dr("FilterValue2"), "").Trim.Replace("'", "''")

                            ' Each enum member produces one fixed predicate: شامل gives LIKE
                            ' '%v%', شباهت_از_ابتدا gives LIKE 'v%', then =, <>, BETWEEN v1 AND
                            ' v2, > and <. A condition type not listed adds nothing.
                            Select Case intConditionTypeIndex
                                Case AdvancedFilterConditionType.شامل
                                    strMainSelect &= "AND (ISNULL(V.[" & strFilterCaption & "],'') LIKE N'%" & strFilterValue1 & "%' ) " & vbCrLf
                                Case AdvancedFilterConditionType.شباهت_از_ابتدا
                                    strMainSelect &= "AND (ISNULL(V.[" & strFilterCaption & "],'') LIKE N'" & strFilterValue1 & "%' ) " & vbCrLf
                                Case AdvancedFilterConditionType.برابر
                                    strMainSelect &= "AND (ISNULL(V.[" & strFilterCaption & "],'') = N'" & strFilterValue1 & "' ) " & vbCrLf
                                Case AdvancedFilterConditionType.مخالف
                                    strMainSelect &= "AND (ISNULL(V.[" & strFilterCaption & "],'') <> N'" & strFilterValue1 & "' ) " & vbCrLf
                                Case AdvancedFilterConditionType.بین
                                    strMainSelect &= "AND (ISNULL(V.[" & strFilterCaption & "],'') BETWEEN N'" & strFilterValue1 & "' AND N'" & strFilterValue2 & "' ) " & vbCrLf
                                Case AdvancedFilterConditionType.بزرگتر_از
                                    strMainSelect &= "AND (ISNULL(V.[" & strFilterCaption & "],'') > N'" & strFilterValue1 & "' ) " & vbCrLf
                                Case AdvancedFilterConditionType.کوچکتر_از
                                    strMainSelect &= "AND (ISNULL(V.[" & strFilterCaption & "],'') < N'" & strFilterValue1 & "' ) " & vbCrLf
                            End Select


                        End If
                End Select

            Next

            ' Row fields can carry their own filters, read from dtColumns_Rows_BasicFilter and
            ' dtColumns_Rows_AdvancedFilter. They go into WHERE, so they remove source rows before
            ' grouping.
            For iRow As Integer = 0 To dtColumns_Rows.Rows.Count - 1

                Dim strRowCaptionName As String = GetStringValue(dtColumns_Rows.Rows(iRow)("FieldCaption"), "")
                Dim strRowFieldName As String = GetStringValue(dtColumns_Rows.Rows(iRow)("FieldName"), "")
                Dim intFilterTypeIndex As Integer = GetNumericValue(dtColumns_Rows.Rows(iRow)("FilterTypeIndex"), -1D)

                Select Case intFilterTypeIndex

                    Case 1
                        'Basic Filtering
                        Dim strFilterValues As String = ""

                        ' Values are matched by FieldName and escaped exactly as in the
                        ' filter-field loop above.
                        For intRow_BasicFilter As Integer = 0 To dtColumns_Rows_BasicFilter.Rows.Count - 1
                            Dim strRow_BasicFieldName As String = GetStringValue(dtColumns_Rows_BasicFilter.Rows(intRow_BasicFilter)("FieldName"), "")
                            Dim strRow_BasicFilterValue As String = GetStringValue(dtColumns_Rows_BasicFilter.Rows(intRow_BasicFilter)("FilterValue"), "")

                            If (strRowFieldName = strRow_BasicFieldName) Then
                                If (strFilterValues.Trim.Length > 0) Then
                                    strFilterValues &= ", "
                                End If
                                strFilterValues &= "N'" & strRow_BasicFilterValue.Replace("'", "''") & "'"
                            End If
                        Next

                        If (strFilterValues.Trim.Length > 0) Then
                            strMainSelect &= "AND (ISNULL(V.[" & strRowCaptionName & "],'') IN (" & strFilterValues & ") ) " & vbCrLf
                        End If

                    Case 2
                        'Advanced Filtering
                        Dim strAdvFilter_Where As String = " FieldName = '" & strRowFieldName & "' "
                        ' Only the first advanced-filter row for the field is used; the predicates
                        ' mirror the filter-field cases.
                        If (dtColumns_Rows_AdvancedFilter.Select(strAdvFilter_Where).Count > 0) Then
                            Dim dr As DataRow = dtColumns_Rows_AdvancedFilter.Select(strAdvFilter_Where)(0)

                            Dim intConditionTypeIndex As AdvancedFilterConditionType = GetNumericValue(dr("ConditionType"), 0D)
                            Dim strFilterValue1 As String = GetStringValue(dr("FilterValue1"), "").Trim.Replace("'", "''")
                            Dim strFilterValue2 As String = GetStringValue(dr("FilterValue2"), "").Trim.Replace("'", "''")

                            Select Case intConditionTypeIndex
                                Case AdvancedFilterConditionType.شامل
                                    strMainSelect &= "AND (ISNULL(V.[" & strRowCaptionName & "],'') LIKE N'%" & strFilterValue1 & "%' ) " & vbCrLf
                                Case AdvancedFilterConditionType.شباهت_از_ابتدا
                                    strMainSelect &= "AND (ISNULL(V.[" & strRowCaptionName & "],'') LIKE N'" & strFilterValue1 & "%' ) " & vbCrLf
                                Case AdvancedFilterConditionType.برابر
                                    strMainSelect &= "AND (ISNULL(V.[" & strRowCaptionName & "],'') = N'" & strFilterValue1 & "' ) " & vbCrLf
                                Case AdvancedFilterConditionType.مخالف
                                    strMainSelect &= "AND (ISNULL(V.[" & strRowCaptionName & "],'') <> N'" & strFilterValue1 & "' ) " & vbCrLf
                                Case AdvancedFilterConditionType.بین
                                    strMainSelect &= "AND (ISNULL(V.[" & strRowCaptionName & "],'') BETWEEN N'" & strFilterValue1 & "' AND N'" & strFilterValue2 & "' ) " & vbCrLf
                                Case AdvancedFilterConditionType.بزرگتر_از
                                    strMainSelect &= "AND (ISNULL(V.[" & strRowCaptionName & "],'') > N'" & strFilterValue1 & "' ) " & vbCrLf
                                Case AdvancedFilterConditionType.کوچکتر_از
                                    strMainSelect &= "AND (ISNULL(V.[" & strRowCaptionName & "],'') < N'" & strFilterValue1 & "' ) " & vbCrLf
                            End Select


                        End If
                End Select

            Next

            ' Column fields are filtered the same way, using dtColumns_Columns_BasicFilter and
            ' dtColumns_Columns_AdvancedFilter.
            For iColumn As Integer = 0 To dtColumns_Columns.Rows.Count - 1

                Dim strColumnCaptionName As String = GetStringValue(dtColumns_Columns.Rows(iColumn)("FieldCaption"), "")
                Dim strColumnFieldName As String = GetStringValue(dtColumns_Columns.Rows(iColumn)("FieldName"), "")
                Dim intFilterTypeIndex As Integer = GetNumericValue(dtColumns_Columns.Rows(iColumn)("FilterTypeIndex"), -1D)

                Select Case intFilterTypeIndex

                    Case 1
                        'Basic Filtering
                        Dim strFilterValues As String = ""

                        For intColumn_BasicFilter As Integer = 0 To dtColumns_Columns_BasicFilter.Rows.Count - 1
                            Dim strColumn_BasicFieldName As String = GetStringValue(dtColumns_Columns_BasicFilter.Rows(intColumn_BasicFilter)("FieldName"), "")
                            Dim strColumn_BasicFilterValue As String = GetStringValue(dtColumns_Columns_BasicFilter.Rows(intColumn_BasicFilter)("FilterValue"), "")

                            If (strColumnFieldName = strColumn_BasicFieldName) Then
                                If (strFilterValues.Trim.Length > 0) Then
                                    strFilterValues &= ", "
                                End If
                                strFilterValues &= "N'" & strColumn_BasicFilterValue.Replace("'", "''") & "'"
                            End If
                        Next

                        If (strFilterValues.Trim.Length > 0) Then
                            strMainSelect &= "AND (ISNULL(V.[" & strColumnCaptionName & "],'') IN (" & strFilterValues & ") ) " & vbCrLf
                        End If

                    Case 2
                        'Advanced Filtering
                        Dim strAdvFilter_Where As String = " FieldName = '" & strColumnFieldName & "' "
                        ' As for row fields, only the first matching advanced row applies, and an
                        ' unknown condition type adds no predicate.
                        If (dtColumns_Columns_AdvancedFilter.Select(strAdvFilter_Where).Count > 0) Then
                            Dim dr As DataRow = dtColumns_Columns_AdvancedFilter.Select(strAdvFilter_Where)(0)

                            Dim intConditionTypeIndex As AdvancedFilterConditionType = GetNumericValue(dr("ConditionType"), 0D)
                            Dim strFilterValue1 As String = GetStringValue(dr("FilterValue1"), "").Trim.Replace("'", "''")
                            Dim strFilterValue2 As String = GetStringValue(dr("FilterValue2"), "").Trim.Replace("'", "''")

                            Select Case intConditionTypeIndex
                                Case AdvancedFilterConditionType.شامل
                                    strMainSelect &= "AND (ISNULL(V.[" & strColumnCaptionName & "],'') LIKE N'%" & strFilterValue1 & "%' ) " & vbCrLf
                                Case AdvancedFilterConditionType.شباهت_از_ابتدا
                                    strMainSelect &= "AND (ISNULL(V.[" & strColumnCaptionName & "],'') LIKE N'" & strFilterValue1 & "%' ) " & vbCrLf
                                Case AdvancedFilterConditionType.برابر
                                    strMainSelect &= "AND (ISNULL(V.[" & strColumnCaptionName & "],'') = N'" & strFilterValue1 & "' ) " & vbCrLf
                                Case AdvancedFilterConditionType.مخالف
                                    strMainSelect &= "AND (ISNULL(V.[" & strColumnCaptionName & "],'') <> N'" & strFilterValue1 & "' ) " & vbCrLf
                                Case AdvancedFilterConditionType.بین
                                    strMainSelect &= "AND (ISNULL(V.[" & strColumnCaptionName & "],'') BETWEEN N'" & strFilterValue1 & "' AND N'" & strFilterValue2 & "' ) " & vbCrLf
                                Case AdvancedFilterConditionType.بزرگتر_از
                                    strMainSelect &= "AND (ISNULL(V.[" & strColumnCaptionName & "],'') > N'" & strFilterValue1 & "' ) " & vbCrLf
                                Case AdvancedFilterConditionType.کوچکتر_از
                                    strMainSelect &= "AND (ISNULL(V.[" & strColumnCaptionName & "],'') < N'" & strFilterValue1 & "' ) " & vbCrLf
                            End Select


                        End If
                End Select

            Next


            ' For data fields, only the basic value list is applied here, against raw values
            ' before aggregation. Advanced filters on data fields compare aggregated values, so
            ' they are written later in HAVING.
            For intData_Row As Integer = 0 To dtColumns_Data.Rows.Count - 1

                Dim strDataCaptionName As String = GetStringValue(dtColumns_Data.Rows(intData_Row)("FieldCaption"), "")
                Dim strDataFieldName As String = GetStringValue(dtColumns_Data.Rows(intData_Row)("FieldName"), "")
                Dim intFilterTypeIndex As Integer = GetNumericValue(dtColumns_Data.Rows(intData_Row)("FilterTypeIndex"), -1D)

                Select Case intFilterTypeIndex

                    Case 0

                    Case 1
                        'Basic Filtering
                        Dim strFilterValues As String = ""

                        For intData_BasicFilter As Integer = 0 To dtColumns_Data_BasicFilter.Rows.Count - 1
                            Dim strData_BasicFieldName As String = GetStringValue(dtColumns_Data_BasicFilter.Rows(intData_BasicFilter)("FieldName"), "")
                            Dim strData_BasicFilterValue As String = GetStringValue(dtColumns_Data_BasicFilter.Rows(intData_BasicFilter)("FilterValue"), "")

                            If (strDataFieldName = strData_BasicFieldName) Then
                                If (strFilterValues.Trim.Length > 0) Then
                                    strFilterValues &= ", "
                                End If
                                strFilterValues &= "N'" & strData_BasicFilterValue.Replace("'", "''") & "'"
                            End If
                        Next

                        If (strFilterValues.Trim.Length > 0) Then
                            strMainSelect &= "AND (ISNULL(V.[" & strDataCaptionName & "],'') IN (" & strFilterValues & ") ) " & vbCrLf
                        End If

                    Case 2

                End Select

            Next


            ' GROUP BY is written only when grouping fields exist, which matches the rule used for
            ' selecting aggregates above.
            If (dtColumns_Rows.Rows.Count > 0) Or (dtColumns_Columns.Rows.Count > 0) Then
                strMainSelect &= "GROUP BY "
            End If

            For iRow As Integer = 0 To dtColumns_Rows.Rows.Count - 1

                Dim strRowCaptionName As String = GetStringValue(dtColumns_Rows.Rows(iRow)("FieldCaption"), "")

                If (iRow > 0) Then
                    strMainSelect &= ", "
                End If

                ' Grouping uses the raw column V.[caption] rather than the ISNULL expression in
                ' the SELECT list. SQL Server allows this because the selected expression is built
                ' only from the grouped column.
                strMainSelect &= "V.[" & strRowCaptionName & "] "
            Next

            ' Joins the row and column grouping lists with a comma only when both are present, as
            ' in the SELECT list.
            If ((dtColumns_Rows.Rows.Count > 0) And (dtColumns_Columns.Rows.Count > 0)) Then
                strMainSelect &= ", "
            End If

            For iColumn As Integer = 0 To dtColumns_Columns.Rows.Count - 1

                Dim strColumnCaptionName As String = GetStringValue(dtColumns_Columns.Rows(iColumn)("FieldCaption"), "")

                If (iColumn > 0) Then
                    strMainSelect &= ", "
                End If

                strMainSelect &= "V.[" & strColumnCaptionName & "] "
            Next

            If (dtColumns_Rows.Rows.Count > 0) Or (dtColumns_Columns.Rows.Count > 0) Then
                ' HAVING (1=1) plays the same role as WHERE (1=1). It is added only alongside
                ' GROUP BY, because aggregate conditions are appended only in that case.
                strMainSelect &= vbCrLf & "HAVING (1=1) " & vbCrLf
            End If

            ' HAVING cannot refer to SELECT aliases, so the aggregate expression, for example
            ' "SUM(V.[Qty]) ", is rebuilt here and repeated in each predicate.
            If ((dtColumns_Rows.Rows.Count > 0 Or dtColumns_Columns.Rows.Count > 0) And (dtColumns_Data.Rows.Count > 0)) Then
                For intData_Row As Integer = 0 To dtColumns_Data.Rows.Count - 1

                    Dim strDataCaptionName As String = GetStringValue(dtColumns_Data.Rows(intData_Row)("FieldCaption"), "")
                    Dim strDataAggrFuncName As String = GetStringValue(dtColumns_Data.Rows(intData_Row)("AggregateFunction"), "")
                    Dim strDataAggrFunc_Caption As String = strDataAggrFuncName & "(V.[" & strDataCaptionName & "]) "

                    Dim strDataFieldName As String = GetStringValue(dtColumns_Data.Rows(intData_Row)("FieldName"), "")
                    Dim intFilterTypeIndex As Integer = GetNumericValue(dtColumns_Data.Rows(intData_Row)("FilterTypeIndex"), -1D)

                    Select Case intFilterTypeIndex

                        Case 0

                        Case 1

                        Case 2
                            'Advanced Filtering
                            Dim strAdvFilter_Where As String = " FieldName = '" & strDataFieldName & "' "
                            If (dtColumns_Data_AdvancedFilter.Select(strAdvFilter_Where).Count > 0) Then
                                Dim dr As DataRow = dtColumns_Data_AdvancedFilter.Select(strAdvFilter_Where)(0)

                                Dim intConditionTypeIndex As AdvancedFilterConditionType = GetNumericValue(dr("ConditionType"), 0D)
                                Dim strFilterValue1 As String = GetStringValue(dr("FilterValue1"), "").Trim.Replace("'", "''")
                                Dim strFilterValue2 As String = GetStringValue(dr("FilterValue2"), "").Trim.Replace("'", "''")
                                ' Values that pass IsNumeric are inserted bare so the aggregate is
                                ' compared as a number; anything else is quoted as N'...'. For
                                ' example, "100" gives "> 100", while "abc" gives "> N'abc'".
                                Dim strNumericValue1 As String = If(IsNumeric(strFilterValue1), strFilterValue1, "N'" & strFilterValue1 & "'")
                                Dim strNumericValue2 As String = If(IsNumeric(strFilterValue2), strFilterValue2, "N'" & strFilterValue2 & "'")

                                Select Case intConditionTypeIndex

                                    Case AdvancedFilterConditionType.شامل
                                        ' ISNULL(...,0) makes a NULL aggregate compare as 0. The
                                        ' two LIKE conditions still quote the value as text,
                                        ' whatever IsNumeric returned.
                                        strMainSelect &= "AND (ISNULL(" & strDataAggrFunc_Caption & ",0) LIKE N'%" & strFilterValue1 & "%' ) " & vbCrLf
                                    Case AdvancedFilterConditionType.شباهت_از_ابتدا
                                        strMainSelect &= "AND (ISNULL(" & strDataAggrFunc_Caption & ",0) LIKE N'" & strFilterValue1 & "%' ) " & vbCrLf
                                    Case AdvancedFilterConditionType.برابر
                                        strMainSelect &= "AND (ISNULL(" & strDataAggrFunc_Caption & ",0) = " & strNumericValue1 & " ) " & vbCrLf
                                    Case AdvancedFilterConditionType.مخالف
                                        strMainSelect &= "AND (ISNULL(" & strDataAggrFunc_Caption & ",0) <> " & strNumericValue1 & " ) " & vbCrLf
                                    Case AdvancedFilterConditionType.بین
                                        strMainSelect &= "AND (ISNULL(" & strDataAggrFunc_Caption & ",0) BETWEEN " & strNumericValue1 & " AND " & strNumericValue2 & " ) " & vbCrLf
                                    Case AdvancedFilterConditionType.بزرگتر_از
                                        strMainSelect &= "AND (ISNULL(" & strDataAggrFunc_Caption & ",0) > " & strNumericValue1 & " ) " & vbCrLf
                                    Case AdvancedFilterConditionType.کوچکتر_از
                                        strMainSelect &= "AND (ISNULL(" & strDataAggrFunc_Caption & ",0) < " & strNumericValue1 & " ) " & vbCrLf
                                End Select


                            End If
                    End Select

                Next
            End If



            ' Only row fields are sorted, ascending by their output aliases. Column-field order is
            ' set later by the DataView sort when the pivot headers are built.
            If dtColumns_Rows.Rows.Count > 0 Then
                strMainSelect &= "ORDER BY "
            End If

            For iRow As Integer = 0 To dtColumns_Rows.Rows.Count - 1

                Dim strRowCaptionName As String = GetStringValue(dtColumns_Rows.Rows(iRow)("FieldCaption"), "")

                If (iRow > 0) Then
                    strMainSelect &= ", "
                End If

                strMainSelect &= "[" & strRowCaptionName & "] ASC "
            Next

            ' The trailing line breaks do not change the meaning of the query.
            strMainSelect &= vbCrLf
            strMainSelect &= vbCrLf
            strMainSelect &= vbCrLf
            strMainSelect &= vbCrLf
            strMainSelect &= vbCrLf

            ' Runs the finished statement. dtBI_01 keeps the flat grouped result, and the freshly
            ' created table is replaced at once by the returned one.
            Dim objSharedSQL As New SharedSQL.SharedSQL
            dtBI_01 = New DataTable
            dtBI_01 = objSharedSQL.Select_As_DataTable(strMainSelect, "")
            ' With no column fields, dtBI and dtBI_01 refer to the same flat table, and the pivot
            ' below is skipped.
            dtBI = dtBI_01

            ' Pivot step: row fields become leading text columns, and each distinct column-field
            ' combination becomes a set of value columns.
            If (dtColumns_Columns.Rows.Count > 0) Then
                dtBI = New DataTable

                ' With no row fields the bound is -1, which declares an empty array.
                Dim strArr_RowFieldNames(dtColumns_Rows.Rows.Count - 1) As String

                For ir As Integer = 0 To dtColumns_Rows.Rows.Count - 1
                    Dim strRowCaptionName As String = GetStringValue(dtColumns_Rows.Rows(ir)("FieldCaption"), "")
                    strArr_RowFieldNames(ir) = strRowCaptionName

                    ' Row columns are added in row-field order and named by caption. Later steps
                    ' rely on this: the copy loop writes by column index, and the cell fill treats
                    ' the first dtColumns_Rows.Count columns as row fields and uses their names in
                    ' dtBI_01 filter expressions.
                    dtBI.Columns.Add(strRowCaptionName)
                Next

                Dim dv_Rows As New DataView(dtBI_01)
                ' Each distinct combination of row values becomes one dtBI row, in order of first
                ' appearance in dtBI_01. With no row fields there is one row of totals (ToTable
                ' would take an empty list of names as every column).
                Dim dtTable_01_DISTINCT_Rows As DataTable = New DataTable
                If strArr_RowFieldNames.Length > 0 Then dtTable_01_DISTINCT_Rows = dv_Rows.ToTable(True, strArr_RowFieldNames) Else dtTable_01_DISTINCT_Rows.Rows.Add()
                ' Copies each distinct combination as strings. With no row fields, the single
                ' blank row has no columns to copy and becomes one empty dtBI row.
                For ir As Integer = 0 To dtTable_01_DISTINCT_Rows.Rows.Count - 1
                    Dim drNew As DataRow = dtBI.NewRow

                    For ic As Integer = 0 To dtTable_01_DISTINCT_Rows.Columns.Count - 1
                        Dim strValue As String = GetStringValue(dtTable_01_DISTINCT_Rows.Rows(ir)(ic), "")
                        drNew(ic) = strValue
                    Next

                    dtBI.Rows.Add(drNew)
                    dtBI.AcceptChanges()
                Next

                ' Collects the column-field captions, which are used both as the sort key and as
                ' the DISTINCT key.
                Dim strArr_ColumnFieldNames(dtColumns_Columns.Rows.Count - 1) As String

                For ic As Integer = 0 To dtColumns_Columns.Rows.Count - 1
                    Dim strColumnCaptionName As String = GetStringValue(dtColumns_Columns.Rows(ic)("FieldCaption"), "")

                    strArr_ColumnFieldNames(ic) = strColumnCaptionName
                Next

                Dim strOrderBy As String = ""
                ' Builds a DataView sort string. For example, column fields Year and Region give
                ' "[Year] ASC , [Region] ASC ", so header groups appear in ascending value order.
                For ic As Integer = LBound(strArr_ColumnFieldNames) To UBound(strArr_ColumnFieldNames)
                    If (ic > 0) Then
                        strOrderBy &= ", "
                    End If
                    strOrderBy &= "[" & strArr_ColumnFieldNames(ic) & "] ASC "
                Next

                Dim dv_Columns As New DataView(dtBI_01, "", strOrderBy, DataViewRowState.CurrentRows)
                ' The view is sorted, so each distinct column combination keeps its first position
                ' in sorted order.
                Dim dtTable_02_DISTINCT_Columns As DataTable = dv_Columns.ToTable(True, strArr_ColumnFieldNames)


                For ir_02 As Integer = 0 To dtTable_02_DISTINCT_Columns.Rows.Count - 1
                    Dim strColumnFilterValue As String = ""
                    Dim strColumnFilterCaption As String = ""
                    ' Joins the combination's values in two forms: with "-" for the column name
                    ' and with line breaks for the caption. For example, values A and North give
                    ' "A-North" and "A" + CRLF + "North".
                    For ic_02 As Integer = 0 To dtTable_02_DISTINCT_Columns.Columns.Count - 1
                        Dim strColumnIndexValue As String = GetStringValue(dtTable_02_DISTINCT_Columns.Rows(ir_02)(ic_02), "")

                        If (ic_02 > 0) Then
                            strColumnFilterValue &= "-"
                            strColumnFilterCaption &= vbCrLf
                        End If

                        strColumnFilterValue &= strColumnIndexValue
                        strColumnFilterCaption &= strColumnIndexValue

                    Next

                    ' Adds one decimal column per data field for every combination. With no data
                    ' fields, no value columns are added and the pivot holds only the row fields.
                    For iDataCol As Integer = 0 To dtColumns_Data.Rows.Count - 1
                        Dim strDataCaptionName As String = GetStringValue(dtColumns_Data.Rows(iDataCol)("FieldCaption"), "")
                        Dim strDataAggrFuncName As String = GetStringValue(dtColumns_Data.Rows(iDataCol)("AggregateFunction"), "")
                        Dim strDataAggrFunc_Caption As String = "جمع"
                        Select Case strDataAggrFuncName
                            Case "SUM"
                                strDataAggrFunc_Caption = "جمع"
                            Case "COUNT"
                                strDataAggrFunc_Caption = "تعداد"
                            Case "AVG"
                                strDataAggrFunc_Caption = "میانگین"
                            Case "MAX"
                                strDataAggrFunc_Caption = "بزرگترین مقدار"
                            Case "MIN"
                                strDataAggrFunc_Caption = "کوچکترین مقدار"
                        End Select

                        ' The last part of the caption equals the aggregate's SQL alias in
                        ' dtBI_01, which the fill loop reads back to locate the value.
                        Dim strNewColumnFilterCaption As String = strDataAggrFunc_Caption & " " & strDataCaptionName

                        Dim newcolumn As New DataColumn
                        ' For example, combination A, North and SUM of Qty give the name
                        ' "A-North-جمع Qty"; the caption holds the same parts separated by line
                        ' breaks.
                        newcolumn.ColumnName = strColumnFilterValue & "-" & strNewColumnFilterCaption
                        newcolumn.Caption = strColumnFilterCaption & vbCrLf & strNewColumnFilterCaption
                        newcolumn.DataType = System.Type.GetType("System.Decimal")

                        dtBI.Columns.Add(newcolumn)
                    Next
                Next

                '-------------------------------------------FILL VALUE IN NewColumns --------------------------------------
                For intRow As Integer = 0 To dtBI.Rows.Count - 1

                    ' Every column is visited, but only the value column whose index equals
                    ' intColumn triggers a lookup. Visiting a row-field column only builds a
                    ' filter that is never used.
                    For intColumn As Integer = 0 To dtBI.Columns.Count - 1

                        ' Each cell starts a fresh filter. The row-field conditions come first
                        ' because those columns precede the value columns in dtBI.
                        Dim strNewColumn_FilterValue As String = " (1=1) " & vbCrLf

                        For iCol As Integer = 0 To dtBI.Columns.Count - 1
                            ' The leading dtBI columns are the row fields, and their values
                            ' constrain the lookup in dtBI_01.
                            If (iCol <= dtColumns_Rows.Rows.Count - 1) Then
                                'Row with one Column
                                Dim strColumnName As String = dtBI.Columns.Item(iCol).ColumnName
                                Dim strColumnValue As String = GetStringValue(dtBI.Rows(intRow)(iCol), "")
                                If (strColumnValue.Trim.Length > 0) Then
                                    strNewColumn_FilterValue &= "AND ([" & strColumnName & "] = '" & strColumnValue.Replace("'", "''") & "') " & vbCrLf
                                Else
                                    ' An empty row value in dtBI can come from NULL in dtBI_01,
                                    ' because GetStringValue defaults it to "". The condition
                                    ' therefore also accepts IS NULL, so the lookup does not miss
                                    ' such rows.
                                    strNewColumn_FilterValue &= "AND ( ([" & strColumnName & "] = '" & strColumnValue.Replace("'", "''") & "') OR ([" & strColumnName & "] IS NULL) ) " & vbCrLf
                                End If

                            ElseIf ((iCol > dtColumns_Rows.Rows.Count - 1) AndAlso (iCol = intColumn)) Then
                                'Its Latest Column
                                Dim strColumnName As String = dtBI.Columns.Item(iCol).ColumnName
                                Dim strColumnCaption As String = dtBI.Columns.Item(iCol).Caption
                                Dim strColumnValue As String = GetStringValue(dtBI.Rows(intRow)(iCol), "")

                                ' Splits the caption back into its parts. The first
                                ' dtColumns_Columns.Count entries are the column-field values and
                                ' the last is the aggregate alias; for example, "A", "North", "جمع
                                ' Qty" with two column fields.
                                Dim arrColumnFilterValue() As String = Split(strColumnCaption, vbCrLf)
                                For iColFilterValue As Integer = 0 To dtColumns_Columns.Rows.Count - 1
                                    ' Adds one equality per column field, pairing each field
                                    ' caption with its value from the header and doubling quotes
                                    ' in the value.
                                    strNewColumn_FilterValue &= "AND ([" & dtColumns_Columns.Rows(iColFilterValue)("FieldCaption") & "] = '" & arrColumnFilterValue(iColFilterValue).Replace("'", "''") & "') " & vbCrLf
                                Next

                                ' Finds the grouped row for this row combination and column
                                ' combination. When no row matches, the cell is left empty rather
                                ' than set to 0.
                                Dim drDATA() As DataRow = dtBI_01.Select(strNewColumn_FilterValue)
                                If (drDATA.Count > 0) Then
                                    Dim drSelected As DataRow = drDATA(0)
                                    ' Reads the aggregate by its alias, the last caption part,
                                    ' taking the first matching row; a null aggregate is stored as
                                    ' 0.
                                    dtBI.Rows(intRow)(intColumn) = GetNumericValue(drSelected(arrColumnFilterValue(UBound(arrColumnFilterValue))), 0D)
                                End If

                            End If
                        Next

                    Next

                Next

            End If

            ' The filter panels are hidden once a report has been built.
            UcBI_BasicFiltering1.Visible = False
            UcBI_AdvancedFiltering1.Visible = False


            ' The display methods run only when every step above succeeded, since any exception
            ' jumps straight to the Catch.
            Create_Grid_Structure_And_FillGrid()


            Fill_Chart()

            blnResult = True

        Catch ex As Exception
            ' On error, the message is shown and False is returned. dtBI_01 and dtBI may already
            ' hold new, partly built tables at that point.
            Msg.Err(ex.Message, "خطا")

        End Try

        Return blnResult
    End Function

#End Region


End Class
