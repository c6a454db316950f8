Imports System.Data.SqlClient
Imports Xunit
Imports WelmeviaLibrary
Imports WelmeviaLibrary.WelmeviaSQL
Imports WelmeviaLibrary.WelmeviaValidation

' WelmeviaLibrary: the SQL builder that every table class of 010 runs through, Persian dates,
' DB values with defaults and the Persian/Arabic letter forms of LIKE searches.
Public Class WelmeviaLibraryTests

    ''' <summary>
    ''' Reads a bound parameter's value by name, so each assertion checks what the builder actually
    ''' bound and not only the SQL text.
    ''' </summary>
    Private Shared Function Param(ByVal Cmd_ As SqlCommand, ByVal Name_ As String) As Object
        Return Cmd_.Parameters(Name_).Value
    End Function

    <Fact>
    Public Sub InsertBindsEveryValueAndNulls()
        ' Each column becomes a bracketed name in the column list and an @-prefixed parameter with
        ' the same name. Both Nothing and DBNull.Value are bound as DBNull.Value, and a byte array
        ' gets SqlDbType.VarBinary.
        Dim Cmd_ = SQL_Builder.Build_Insert_Command("GN_Note", New Object() {"RowName", "Des", "Photo", "GN_Company_ID"},
                                                    New Object() {"یادداشت", Nothing, New Byte() {1, 2}, DBNull.Value})
        Assert.Equal("INSERT INTO GN_Note ([RowName], [Des], [Photo], [GN_Company_ID]) VALUES (@RowName, @Des, @Photo, @GN_Company_ID)", Cmd_.CommandText)
        Assert.Equal(4, Cmd_.Parameters.Count)
        Assert.Equal("یادداشت", Param(Cmd_, "@RowName"))
        Assert.Equal(DBNull.Value, Param(Cmd_, "@Des"))
        Assert.Equal(SqlDbType.VarBinary, Cmd_.Parameters("@Photo").SqlDbType)
        Assert.Equal(DBNull.Value, Param(Cmd_, "@GN_Company_ID"))
    End Sub

    <Fact>
    Public Sub UpdateWritesSqlKeywordInlineAndLeavesWhereParamsToCaller()
        ' As GN_AppSetting.Update_EXE_Version and the table classes do: the caller adds @RowID afterwards.
        Dim Cmd_ = SQL_Builder.Build_Update_Command(UpdateTable_Name:="AC_DocD",
                                                    Select_Column_Names:=New Object() {"RowID", "Des", "UpdateServerDateTime", "RowUpdateVersion"},
                                                    New_Values:=New Object() {7, Nothing, SQL_Builder.Sql_Keyword & " GETDATE() ", "<<Sql_Keyword>> (RowUpdateVersion + 1) "},
                                                    Where_Statement:="(RowID = @RowID)")
        ' Values that start with the Sql_Keyword marker go into SET as raw SQL, with the marker
        ' removed and no parameter. The literal "<<Sql_Keyword>>" is handled the same way as
        ' SQL_Builder.Sql_Keyword, so four columns yield only two parameters.
        Assert.Equal("UPDATE AC_DocD SET [RowID] = @New_RowID, [Des] = @New_Des, [UpdateServerDateTime] = GETDATE(), [RowUpdateVersion] = (RowUpdateVersion + 1) WHERE (RowID = @RowID)", Cmd_.CommandText)
        Assert.Equal(2, Cmd_.Parameters.Count)
        ' SET parameters carry a New_ prefix, so they cannot clash with WHERE parameters that the
        ' caller adds under the plain column name.
        Assert.Equal(7, Param(Cmd_, "@New_RowID"))
        Assert.Equal(DBNull.Value, Param(Cmd_, "@New_Des"))
        Cmd_.Parameters.AddWithValue("@RowID", 7)           ' does not meet a SET parameter
        Assert.Equal(3, Cmd_.Parameters.Count)
    End Sub

    <Fact>
    Public Sub DeleteAndSelectAll()
        ' In DELETE, a Nothing value becomes an IS NULL test with no parameter, since "= NULL"
        ' never matches in SQL. Two conditions therefore bind just one parameter.
        Dim Del_ = SQL_Builder.Build_Delete_Command("AC_DocD", New Object() {"AC_DocH_ID", "Des"}, New Object() {15L, Nothing})
        Assert.Equal("DELETE FROM AC_DocD WHERE ([AC_DocH_ID] = @AC_DocH_ID) AND ([Des] IS NULL)", Del_.CommandText)
        Assert.Equal(15L, Param(Del_, "@AC_DocH_ID"))
        Assert.Equal(1, Del_.Parameters.Count)

        ' SelectAll appends the where text verbatim and binds nothing, so the caller must add
        ' @RowID itself.
        Dim Sel_ = SQL_Builder.Build_SelectAll_Command(Table_Name:="AC_DocD", Where_Statement:="RowID = @RowID")
        Assert.Equal("SELECT * FROM AC_DocD WHERE RowID = @RowID", Sel_.CommandText)
        Assert.Equal(0, Sel_.Parameters.Count)
        ' Column names and values are paired by position, so arrays of different lengths raise
        ' ArgumentException.
        Assert.Throws(Of ArgumentException)(Sub() SQL_Builder.Build_Insert_Command("T", New Object() {"A", "B"}, New Object() {1}))
    End Sub

    <Fact>
    Public Sub PersianDatesRoundTrip()
        ' 1 Farvardin 1402 falls on 21 March 2023. Fa_Date writes month and day as two digits.
        Assert.Equal("1402/01/01", FarsiDate.Fa_Date(New Date(2023, 3, 21)))
        Assert.Equal(New Date(2023, 3, 21), FarsiDate.En_Date("1402/01/01"))
        Assert.Equal(New Date(2025, 3, 20), FarsiDate.En_Date("1403/12/30"))     ' 1403 is a leap year
        Assert.Equal("1403/12/30", FarsiDate.Fa_Date(FarsiDate.En_Date("1403/12/30")))
        ' strFarsiDate reads today from the clock, so it matches Fa_Date(Date.Today) only while
        ' both calls fall on the same day.
        Assert.Equal(FarsiDate.Fa_Date(Date.Today), FarsiDate.strFarsiDate)
        ' Test_Date returns an empty string for a valid date and non-empty text otherwise. A
        ' one-digit month is accepted here, and month 6 allows 31 days.
        Assert.Equal("", FarsiDate.Test_Date("1402/6/31"))
    End Sub

    <Fact>
    Public Sub InvalidPersianDates()
        ' The cases cover leap years, month lengths (months 1–6 have 31 days, 7–11 have 30, and 12
        ' has 29 or 30), month range, separator, two-digit year and empty input.
        Assert.NotEqual("", FarsiDate.Test_Date("1402/12/30"))                   ' 1402 is not a leap year
        Assert.NotEqual("", FarsiDate.Test_Date("1402/07/31"))                   ' month 7 has 30 days
        Assert.NotEqual("", FarsiDate.Test_Date("1402/13/01"))
        Assert.NotEqual("", FarsiDate.Test_Date("1402-01-01"))
        Assert.NotEqual("", FarsiDate.Test_Date("02/01/01"))
        Assert.NotEqual("", FarsiDate.Test_Date(""))
        ' Unlike Test_Date, which returns text, En_Date throws FormatException for an impossible
        ' date.
        Assert.Throws(Of FormatException)(Function() FarsiDate.En_Date("1402/12/30"))
    End Sub

    <Fact>
    Public Sub GetNumericValueDefaults()
        ' GetNumericValue returns a Decimal. DBNull, Nothing, non-numeric text and empty text fall
        ' back to the default, which is 0 when omitted; trimmed numeric text and other numeric
        ' types are converted.
        Assert.Equal(0D, Validating.GetNumericValue(DBNull.Value))
        Assert.Equal(-1D, Validating.GetNumericValue(DBNull.Value, -1))
        Assert.Equal(-1D, Validating.GetNumericValue(Nothing, -1))
        Assert.Equal(-1D, Validating.GetNumericValue("abc", -1))
        Assert.Equal(-1D, Validating.GetNumericValue("", -1))
        Assert.Equal(12.5D, Validating.GetNumericValue(" 12.5 ", -1))
        Assert.Equal(42D, Validating.GetNumericValue(42L, -1))
        ' The String and Boolean getters use the same default rule, and 1 converts to True.
        Assert.Equal("x", Validating.GetStringValue(DBNull.Value, "x"))
        Assert.True(Validating.GetBooleanValue(1, False))
        Assert.False(Validating.GetBooleanValue(DBNull.Value, False))
    End Sub

    <Fact>
    Public Sub FarsiAndArabicLetterForms()
        Dim Mixed_ As String = "كيك" & ChrW(&H6CC)                                ' كيكی: Arabic kaf/yeh with a Persian yeh
        ' GetFarsi turns Arabic kaf and yeh into their Persian forms, and GetArabic does the
        ' reverse. GetFarsi2 changes only yeh to Persian and GetFarsi3 only kaf, as the expected
        ' strings show.
        Assert.Equal("کیکی", Validating.GetFarsi(Mixed_))
        Assert.Equal("كيكي", Validating.GetArabic(Mixed_))
        Assert.Equal("كیكی", Validating.GetFarsi2(Mixed_))
        Assert.Equal("کيکي", Validating.GetFarsi3(Mixed_))
        ' Since both letter forms map to one result, a Persian and an Arabic spelling normalize to
        ' the same search text.
        Assert.Equal(Validating.GetFarsi(Mixed_), Validating.GetFarsi(Validating.GetArabic(Mixed_)))
        ' Leading and trailing blanks are dropped, and each run of spaces collapses to one.
        Assert.Equal("a b c", Validating.GetRemoveExtraBlank("  a   b  c "))
    End Sub

    <Fact>
    Public Sub AmountInPersianWords()
        ' The amount is passed as text and the .0000 fraction adds no words. The parts are joined
        ' with "و", so 251 reads as 200, 50 and 1, and zero has its own word.
        Assert.Equal("یک میلیون و پانصد هزار", Fa_Money.Fa_Money("1500000.0000"))
        Assert.Equal("دویست و پنجاه و یک", Fa_Money.Fa_Money("251"))
        Assert.Equal("صفر", Fa_Money.Fa_Money("0"))
    End Sub

End Class
