' Shared helpers used across the ERP client, grouped in one class with no instance state. They
' cover Shamsi date arithmetic and formatting, dotted version comparison, weighted check-digit
' codes, national-code checking and generation, registry reads and writes, HTTP downloads with
' JSON-to-DataTable parsing, conversion of Persian text to single-byte output, and CSV export of a
' Janus grid. The date helpers check input with FarsiDate.Test_Date before converting with
' FarsiDate.En_Date. ReturnSupportRemainedDays reads its start date through RegValue, and
' Create_Fake_NationalCode builds its check digit the same way Is_NationalCode_Valid checks it.
' Most methods catch their own exceptions and return an empty or default value, sometimes after
' showing a message through Msg.
Imports System.Windows
Imports WelmeviaLibrary.ImproveClassEx
Imports Newtonsoft.Json
Imports WelmeviaLibrary
Imports WelmeviaLibrary.WelmeviaSQL
Imports System.Text
Imports System.IO
Imports WelmeviaLibrary.AmirPicBox
Imports ERP_Library
Imports WelmeviaLibrary.WelmeviaValidation
Imports Microsoft.Win32

Namespace Common

''' <summary>
''' Every member is Shared, so callers use Common.Method directly and no state carries over between
''' calls.
''' </summary>
Public Class Common
    ''' <summary>
    ''' DD_MM_YYYY starts at 1, so YYYY_MM_DD is 2; the two date converters each honour only one of
    ''' these values.
    ''' </summary>
    Public Enum DateOutputFormat
        DD_MM_YYYY = 1
        YYYY_MM_DD
    End Enum

    Public Enum WindowsPersian_To_DosPersian_IranSystem_OutPutType
        String_Format
        ANSI_Format
    End Enum

    Public Const BlankSearchReplace As String = "abcdefghijklmnopqrstuvwxyz0123456789"
    ''' <summary>
    ''' Left-pads Value_ with zeros to OutputLength_ characters so codes sort correctly as text,
    ''' e.g. ("42", 5) gives "00042".
    ''' </summary>
    Public Shared Function GetRowCodeSort(ByVal Value_ As String, ByVal OutputLength_ As Integer) As String
        Dim Result As String = ""
        ' When Value_ is already as long as or longer than OutputLength_, the upper bound is
        ' negative, the loop never runs, and Value_ is returned unpadded and untruncated.
        For p As Integer = 0 To OutputLength_ - Value_.Length - 1
            Result += "0"
        Next

        Result += Value_

        Return Result
    End Function

    ''' <summary>
    ''' Downloads the resource at path_ as text; any failure (bad address, network error) is
    ''' swallowed and yields an empty string.
    ''' </summary>
    Public Shared Function GetDataFromInternet(ByVal path_ As String) As String
        Dim strHTML As String = ""

        Try
            Dim objWebClient As New Net.WebClient
            Dim objStream As IO.Stream
            objStream = objWebClient.OpenRead(path_)
            Dim objReader As New IO.StreamReader(objStream)

            strHTML = objReader.ReadToEnd()

        Catch ex As Exception
        End Try

        Return strHTML
    End Function

    ''' <summary>
    ''' Appends a two-digit-range check value to value_: the number is zero-padded to 15 digits, and
    ''' each digit gets a weight (8 down to 1 for the last eight from the right, then 9 up to 15 for
    ''' the rest). The weighted sum mod 99 goes after a slash.
    ''' </summary>
    Public Shared Function Create_Shenase_Mellat(ByVal value_ As Double) As String
        Dim res As String = ""
        Dim jam As Double = 0
        ' The fixed 15-digit format makes every Substring below valid, and d1 is always the
        ' rightmost digit.
        Dim sValue As String = value_.ToString("000000000000000")
        Dim d1 As String = sValue.Substring(sValue.Length - 1, 1)
        Dim d2 As String = sValue.Substring(sValue.Length - 2, 1)
        Dim d3 As String = sValue.Substring(sValue.Length - 3, 1)
        Dim d4 As String = sValue.Substring(sValue.Length - 4, 1)
        Dim d5 As String = sValue.Substring(sValue.Length - 5, 1)
        Dim d6 As String = sValue.Substring(sValue.Length - 6, 1)
        Dim d7 As String = sValue.Substring(sValue.Length - 7, 1)
        Dim d8 As String = sValue.Substring(sValue.Length - 8, 1)
        Dim d9 As String = sValue.Substring(sValue.Length - 9, 1)
        Dim d10 As String = sValue.Substring(sValue.Length - 10, 1)
        Dim d11 As String = sValue.Substring(sValue.Length - 11, 1)
        Dim d12 As String = sValue.Substring(sValue.Length - 12, 1)
        Dim d13 As String = sValue.Substring(sValue.Length - 13, 1)
        Dim d14 As String = sValue.Substring(sValue.Length - 14, 1)
        Dim d15 As String = sValue.Substring(sValue.Length - 15, 1)

        ' Example for 123: digits 3, 2, 1 carry weights 8, 7, 6, so jam = 24 + 14 + 6 = 44; every
        ' other padded digit is zero.
        jam += CInt(d1) * 8
        jam += CInt(d2) * 7
        jam += CInt(d3) * 6
        jam += CInt(d4) * 5
        jam += CInt(d5) * 4
        jam += CInt(d6) * 3
        jam += CInt(d7) * 2
        jam += CInt(d8) * 1
        jam += CInt(d9) * 9
        jam += CInt(d10) * 10
        jam += CInt(d11) * 11
        jam += CInt(d12) * 12
        jam += CInt(d13) * 13
        jam += CInt(d14) * 14
        jam += CInt(d15) * 15

        ' Continuing the example, 44 Mod 99 = 44, so the result is "123/44"; the prefix is
        ' value_.ToString, not the padded form.
        res = value_.ToString + "/" + (jam Mod 99).ToString

        Return res
    End Function

    ''' <summary>
    ''' Month lengths for the Shamsi calendar: months 1–6 have 31 days, 7–11 have 30, and month 12
    ''' has 29 unless the year is in the list below. Any other month number falls through to the
    ''' initial 31.
    ''' </summary>
    Public Shared Function Get_Month_DaysCount(ByVal MonthNumber_ As Integer, ByVal Year_ As Integer) As Integer
        Dim Result As Integer = 31

        Select Case MonthNumber_
            Case 1 To 6
                Result = 31
            Case 7 To 11
                Result = 30
            Case 12
                Result = 29

                ' The listed years run from 1363 to 1451 in steps of four; e.g. month 12 of 1399
                ' gives 30, of 1400 gives 29, and years outside that span always give 29.
                Select Case Year_
                    Case 1363,
                        1367,
                        1371,
                        1375,
                        1379,
                        1383,
                        1387,
                        1391,
                        1395,
                        1399,
                        1403,
                        1407,
                        1411,
                        1415,
                        1419,
                        1423,
                        1427,
                        1431,
                        1435,
                        1439,
                        1443,
                        1447,
                        1451
                        Result = 30
                End Select
        End Select

        Return Result
    End Function

    ''' <summary>
    ''' Returns True when VerCompare_ is a higher dotted version than VerCurrent_, comparing numeric
    ''' parts left to right, e.g. ("1.2.3", "1.3.0") is True at the second part. Equal versions give
    ''' False.
    ''' </summary>
    Public Shared Function CompareVersion_IsGreaterThan(ByVal VerCurrent_ As String, ByVal VerCompare_ As String) As Boolean
        Dim Result As Boolean = False
        Try
            VerCurrent_ = VerCurrent_.Trim()
            VerCompare_ = VerCompare_.Trim()

            Dim VerCurrent_Arr() As String = Split(VerCurrent_, ".")
            Dim VerCompare_Arr() As String = Split(VerCompare_, ".")

            ' The loop runs over VerCompare_'s parts. If VerCurrent_ has fewer parts, indexing
            ' past its end throws and the catch returns False; if VerCompare_ is shorter and all
            ' its parts match, the result is also False. A non-numeric part likewise ends in
            ' False.
            For p As Integer = 0 To UBound(VerCompare_Arr)
                ' The first differing part decides the outcome; equal parts move on to the next
                ' position.
                If CInt(VerCompare_Arr(p)) > CInt(VerCurrent_Arr(p)) Then
                    Result = True
                    Exit For
                ElseIf CInt(VerCompare_Arr(p)) < CInt(VerCurrent_Arr(p)) Then
                    Exit For
                Else
                    Dim val1 As Integer = CInt(VerCompare_Arr(p))
                    Dim val2 As Integer = CInt(VerCurrent_Arr(p))
                End If
            Next
        Catch ex As Exception
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Mirror of CompareVersion_IsGreaterThan: True only when VerCompare_ is lower, e.g. ("2.0",
    ''' "1.9") is True at the first part, with the same part-count and parse-failure behaviour.
    ''' </summary>
    Public Shared Function CompareVersion_IsLessThan(ByVal VerCurrent_ As String, ByVal VerCompare_ As String) As Boolean
        Dim Result As Boolean = False
        Try
            VerCurrent_ = VerCurrent_.Trim()
            VerCompare_ = VerCompare_.Trim()

            Dim VerCurrent_Arr() As String = Split(VerCurrent_, ".")
            Dim VerCompare_Arr() As String = Split(VerCompare_, ".")

            ' The first differing part settles the result, and later parts are never read.
            For p As Integer = 0 To UBound(VerCompare_Arr)
                If CInt(VerCompare_Arr(p)) < CInt(VerCurrent_Arr(p)) Then
                    Result = True
                    Exit For
                ElseIf CInt(VerCompare_Arr(p)) > CInt(VerCurrent_Arr(p)) Then
                    Exit For
                Else
                    Dim val1 As Integer = CInt(VerCompare_Arr(p))
                    Dim val2 As Integer = CInt(VerCurrent_Arr(p))
                End If
            Next
        Catch ex As Exception
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Converts a Shamsi date string to a Gregorian "yyyy/MM/dd" string, or returns an empty string
    ''' when the input fails FarsiDate.Test_Date.
    ''' </summary>
    Public Shared Function MiladiDate_YYYY_MM_DD(ByVal ShamsiDate_ As String) As String
        Dim Result As String = ""
        ' Test_Date returning empty text is treated as success; only then is En_Date called, so
        ' invalid input never reaches the conversion.
        If FarsiDate.Test_Date(ShamsiDate_) = "" Then
            Dim miladi_date As DateTime = FarsiDate.En_Date(ShamsiDate_)

            Result = miladi_date.Year.ToString("0000") + "/" + miladi_date.Month.ToString("00") + "/" + miladi_date.Day.ToString("00")
        End If

        Return Result
    End Function

    ''' <summary>
    ''' Rearranges a fixed-layout yyyy?MM?dd string; characters 4 and 7 are skipped, so any
    ''' separator works. e.g. "1402/07/15" becomes "15/07/1402".
    ''' </summary>
    Public Shared Function YYYY_MM_DD_Date_To_SpeceficFormat(ByVal YYYY_MM_DD_Date_ As String, ByVal outputFormat_ As DateOutputFormat) As String
        Dim ReturnValue As String = ""
        Try
            Dim Year2 As String = ""
            Dim Month2 As String = ""
            Dim Day2 As String = ""

            YYYY_MM_DD_Date_ = YYYY_MM_DD_Date_.Trim()
            ' After trimming, input that is not exactly 10 characters leaves all parts empty, and
            ' DD_MM_YYYY then yields "//".
            If YYYY_MM_DD_Date_.Length = 10 Then
                Year2 = YYYY_MM_DD_Date_.Substring(0, 4)
                Month2 = YYYY_MM_DD_Date_.Substring(5, 2)
                Day2 = YYYY_MM_DD_Date_.Substring(8, 2)
            End If

            ' Only DD_MM_YYYY is handled; asking for YYYY_MM_DD returns an empty string.
            Select Case outputFormat_
                Case DateOutputFormat.DD_MM_YYYY
                    ReturnValue = Day2 + "/" + Month2 + "/" + Year2
            End Select

        Catch ex As Exception
            Msg.Err(ex.Message, "خطا")
        End Try

        Return ReturnValue
    End Function

    ''' <summary>
    ''' Turns an M/D/Y string whose parts may lack padding into "yyyy/MM/dd", e.g. "3/7/2024"
    ''' becomes "2024/03/07".
    ''' </summary>
    Public Shared Function MM_DD_YYYY_Date_To_SpeceficFormat(ByVal MM_DD_YYYY_Date_ As String, ByVal outputFormat_ As DateOutputFormat) As String
        Dim ReturnValue As String = ""
        Try
            Dim Year2 As String = ""
            Dim Month2 As String = ""
            Dim Day2 As String = ""

            MM_DD_YYYY_Date_ = MM_DD_YYYY_Date_.Trim()
            Dim arr() As String
            ' The split relies on the slash; input without exactly three parts leaves all fields
            ' empty, and a YYYY_MM_DD request then returns "//".
            arr = MM_DD_YYYY_Date_.Split("/")
            If arr.Length = 3 Then
                Dim len1 As Integer = MM_DD_YYYY_Date_.Length
                ' CInt normalises each part before re-padding; a non-numeric part throws, shows
                ' the error, and the method returns an empty string.
                Month2 = CInt(arr(0)).ToString("00")
                Day2 = CInt(arr(1)).ToString("00")
                Year2 = CInt(arr(2)).ToString("0000")
            End If

            Select Case outputFormat_
                Case DateOutputFormat.YYYY_MM_DD
                    ReturnValue = Year2 + "/" + Month2 + "/" + Day2
            End Select

        Catch ex As Exception
            Msg.Err(ex.Message, "خطا")
        End Try

        Return ReturnValue
    End Function

    ''' <summary>
    ''' A value passes only when, after trimming, it is 11 characters, starts with "09" and
    ''' satisfies IsNumeric, e.g. "09123456789". A Nothing argument throws at Trim.
    ''' </summary>
    Public Shared Function IsMobileNumberValid(value_ As String) As Boolean
        value_ = value_.Trim
        If value_.Length <> 11 Then
            Return False
        End If

        ' The length check runs first, so Substring(0, 2) is always in range here.
        If value_.Substring(0, 2) <> "09" Then
            Return False
        End If

        If Not IsNumeric(value_) Then
            Return False
        End If

        Return True
    End Function
    ''' <summary>
    ''' Adds AddedMonth_ months to a Shamsi "yyyy/MM/dd" date, clamping the day to the target
    ''' month's length. An invalid date returns an empty string.
    ''' </summary>
    Public Shared Function AddMonth(ByVal FDate_ As String, ByVal AddedMonth_ As Integer) As String
        Dim ReturnValue As String = ""
        If FarsiDate.Test_Date(FDate_) = "" Then
            Dim YearNumber As Integer = CInt(FDate_.Substring(0, 4))
            Dim MonthNumber As Integer = CInt(FDate_.Substring(5, 2))
            Dim DayNumber As Integer = CInt(FDate_.Substring(8, 2))
            Dim FinalYearNumber As Integer = YearNumber
            Dim FinalMonthNumber As Integer = MonthNumber
            Dim FinalDayNumber As Integer

            ' Months advance one step at a time and wrap from 12 to 1 with a year increment; zero
            ' or a negative count leaves the month unchanged.
            For p As Integer = 1 To AddedMonth_
                FinalMonthNumber = FinalMonthNumber + 1
                If FinalMonthNumber = 13 Then
                    FinalMonthNumber = 1
                    FinalYearNumber = FinalYearNumber + 1
                End If
            Next

            FinalDayNumber = DayNumber
            ' Clamping caps months 7–11 at 30 and month 12 at 29, without consulting
            ' Get_Month_DaysCount's year list; e.g. "1402/06/31" plus 1 gives "1402/07/30", and
            ' "1402/11/30" plus 1 gives "1402/12/29".
            Select Case FinalMonthNumber
                Case 7, 8, 9, 10, 11
                    Select Case DayNumber
                        Case 1 To 30

                        Case 31
                            FinalDayNumber = 30
                    End Select
                Case 12
                    Select Case DayNumber
                        Case 1 To 29

                        Case 30, 31
                            FinalDayNumber = 29
                    End Select
            End Select

            ReturnValue = FinalYearNumber.ToString("0000") + "/" + FinalMonthNumber.ToString("00") + "/" + FinalDayNumber.ToString("00")
        End If

        Return ReturnValue
    End Function

    ''' <summary>
    ''' Downloads JSON from URL_ and loads it into a table with all-string columns. It expects a
    ''' top-level array of flat objects. On any error the table built so far is returned, and the
    ''' message is shown only when IsShowErr is set.
    ''' </summary>
    Public Shared Function Json_AS_DataTable(ByVal URL_ As String, IsShowErr As Boolean) As DataTable
        Dim ReturnDT As New DataTable
        Try
            'START - Read From Internet
            Dim strJson As String = ""
            Dim myRequest As Net.HttpWebRequest
            Dim res As Net.HttpWebResponse = Nothing
            Dim objReader As StreamReader
            ' WebRequest.Create picks the request type from the URL scheme; the cast succeeds only
            ' for HTTP or HTTPS addresses.
            myRequest = CType(CType(System.Net.WebRequest.Create(URL_), _
                System.Net.HttpWebRequest), System.Net.HttpWebRequest)
            res = CType(myRequest.GetResponse(), System.Net.HttpWebResponse)
            objReader = New StreamReader(res.GetResponseStream())

            strJson = objReader.ReadToEnd()
            'END - Read From Internet

            Dim strreader As StringReader = New StringReader(strJson)
            Dim reader As JsonTextReader = New JsonTextReader(strreader)
            Dim val As String = ""
            Dim TempPropertyName As String = ""
            Dim LevelNumber As Integer = 0
            ' The reader walks tokens in document order; properties and values are matched by
            ' position, with TempPropertyName remembering the most recent property name.
            While (reader.Read())
                Select Case reader.TokenType.ToString.ToLower
                    Case "StartArray".ToLower
                    Case "StartObject".ToLower
                        ' LevelNumber is never decremented, so it counts objects seen rather than
                        ' nesting depth. Each object, including a nested one, adds a new row.
                        LevelNumber += 1

                        ReturnDT.Rows.Add()
                    Case "PropertyName".ToLower
                        ' Columns come only from the first object's property names; a later object
                        ' with a property that the first lacked makes the row assignment throw,
                        ' ending the parse.
                        If LevelNumber = 1 Then
                            ReturnDT.Columns.Add(reader.Value, Type.GetType("System.String"))
                        End If
                        TempPropertyName = reader.Value
                    Case "String".ToLower
                        ' Only string tokens are stored, so numeric, boolean and null values leave
                        ' their cells empty.
                        ReturnDT.Rows(ReturnDT.Rows.Count - 1)(TempPropertyName) = reader.Value
                    Case "EndObject".ToLower
                    Case "EndArray".ToLower
                        ' The first EndArray stops reading, so an array nested inside an object
                        ' also ends the parse early.
                        Exit While
                End Select
            End While

            ' Marks the rows as unchanged, so the returned table reports no pending changes; the
            ' error path skips this.
            ReturnDT.AcceptChanges()
        Catch ex As Exception
            If IsShowErr Then
                Msg.Err(ex.Message, "خطا")
            End If
        End Try

        Return ReturnDT
    End Function

    ''' <summary>
    ''' Maps 1–12 to the Persian month name; any other number gives an empty string.
    ''' </summary>
    Public Shared Function Get_MonthName_Persian(ByVal MonthNumber_ As Integer) As String
        Dim ReturnValue As String = ""
        Select Case MonthNumber_
            Case 1
                ReturnValue = "فروردین"
            Case 2
                ReturnValue = "اردیبهشت"
            Case 3
                ReturnValue = "خرداد"
            Case 4
                ReturnValue = "تیر"
            Case 5
                ReturnValue = "مرداد"
            Case 6
                ReturnValue = "شهریور"
            Case 7
                ReturnValue = "مهر"
            Case 8
                ReturnValue = "آبان"
            Case 9
                ReturnValue = "آذر"
            Case 10
                ReturnValue = "دی"
            Case 11
                ReturnValue = "بهمن"
            Case 12
                ReturnValue = "اسفند"
        End Select

        Return ReturnValue
    End Function

    ''' <summary>
    ''' Converts Unicode Persian text into a byte array for DOS-style single-byte output, via the
    ''' hex codes that ConvertWindowsPersianToDos produces.
    ''' </summary>
    Public Shared Function WindowsPersian_To_DosPersian_IranSystem(value_ As String) As Byte()
        Dim ConvObj As New ERP_Library.ConvertWindowsPersianToDos
        ' Each list item is a hexadecimal code string for one output character.
        Dim WinPersian_List_ As List(Of String) = ConvObj.get_Unicode_To_IranSystem(value_)
        Dim value As String = ""
        Dim DosPersianValue As String = ""
        ' The list is read from its last item to its first, so the last code becomes the first
        ' character of the output.
        For p As Integer = WinPersian_List_.Count - 1 To 0 Step -1
            Dim IntegerValue As Integer
            Dim HexValue As String = WinPersian_List_.Item(p)
            Try
                ' An item that does not parse as hex is skipped silently and does not stop the
                ' conversion.
                IntegerValue = Convert.ToInt32(HexValue, 16)
                DosPersianValue += Microsoft.VisualBasic.Chr(IntegerValue)
            Catch ex As Exception
            End Try
        Next
        value = DosPersianValue.Trim()

        ' The characters are re-encoded through windows-1252 to produce the final single bytes.
        Dim ansiEncoding As Encoding = Encoding.GetEncoding("windows-1252")
        Dim unicodeEncoding As Encoding = Encoding.Unicode
        Dim unicodeBytes As Byte() = unicodeEncoding.GetBytes(value)

        Return Encoding.Convert(unicodeEncoding, ansiEncoding, unicodeBytes)
    End Function

    ''' <summary>
    ''' Encodes value_ as windows-1252 bytes; characters that the code page cannot represent are
    ''' replaced by Encoding.Convert's default fallback character.
    ''' </summary>
    Public Shared Function StringToByte(value_ As String) As Byte()
        Dim value As String = value_

        Dim ansiEncoding As Encoding = Encoding.GetEncoding("windows-1252")
        Dim unicodeEncoding As Encoding = Encoding.Unicode
        Dim unicodeBytes As Byte() = unicodeEncoding.GetBytes(value)

        Return Encoding.Convert(unicodeEncoding, ansiEncoding, unicodeBytes)
    End Function

    ''' <summary>
    ''' Writes Value under SubKeyName in the chosen hive, creating the subkey if it does not exist,
    ''' and shows a message on failure.
    ''' </summary>
    Public Shared Function WriteToRegistry(ByVal ParentKeyHive As RegistryHive, ByVal SubKeyName As String, ByVal ValueName As String, ByVal Value As Object) As Boolean
        Dim ParentKey As RegistryKey, SubKey As RegistryKey

        Try

            'Create the parent key variable
            Select Case ParentKeyHive
                ' A hive value outside these cases leaves ParentKey unset; the resulting null
                ' dereference is caught like any other failure.
                Case RegistryHive.ClassesRoot
                    ParentKey = Registry.ClassesRoot
                Case RegistryHive.CurrentConfig
                    ParentKey = Registry.CurrentConfig
                Case RegistryHive.CurrentUser
                    ParentKey = Registry.CurrentUser
                Case RegistryHive.DynData
                    ParentKey = Registry.DynData
                Case RegistryHive.LocalMachine
                    ParentKey = Registry.LocalMachine
                Case RegistryHive.PerformanceData
                    ParentKey = Registry.PerformanceData
                Case RegistryHive.Users
                    ParentKey = Registry.Users
            End Select

            'Open the sub key
            SubKey = ParentKey.OpenSubKey(SubKeyName, True)

            'If sub key does not exist, create it
            If SubKey Is Nothing Then SubKey = ParentKey.CreateSubKey(SubKeyName)

            'Set the value of the sub keys value name
            SubKey.SetValue(ValueName, Value)

        Catch ex As Exception
            ' Any failure, such as missing write access, is reported as a permission problem that
            ' tells the user to start the program with Run As Administrator.
            Msg.Err("شما دسترسی نوشتن در رجیستری را ندارید" + vbCrLf +
                    "برای رفع این مشکل، برنامه را با روش" + vbCrLf +
                    "Run As Administrator" + vbCrLf +
                    "باز کنید", "خطا")
        End Try


        ' True is returned on both paths, so callers learn of a failed write only through the
        ' message shown above.
        Return True
    End Function
    ''' <summary>
    ''' Reads a registry value as a string and reports problems through the optional ByRef ErrInfo
    ''' instead of throwing.
    ''' </summary>
    Public Shared Function RegValue(ByVal Hive As Microsoft.Win32.RegistryHive, ByVal Key As String _
    , ByVal ValueName As String, Optional ByRef ErrInfo As String = "") As String
        Dim ModePresent As String
        Dim RootKey As Microsoft.Win32.RegistryKey
        ' An unmatched hive leaves RootKey unset; the OpenSubKey call inside the Try then fails
        ' and its message lands in ErrInfo.
        Select Case Hive
            Case Microsoft.Win32.RegistryHive.ClassesRoot
                RootKey = Microsoft.Win32.Registry.ClassesRoot
            Case Microsoft.Win32.RegistryHive.CurrentConfig
                RootKey = Microsoft.Win32.Registry.CurrentConfig
            Case Microsoft.Win32.RegistryHive.CurrentUser
                RootKey = Microsoft.Win32.Registry.CurrentUser
            Case Microsoft.Win32.RegistryHive.DynData
                RootKey = Microsoft.Win32.Registry.DynData
            Case Microsoft.Win32.RegistryHive.LocalMachine
                RootKey = Microsoft.Win32.Registry.LocalMachine
            Case Microsoft.Win32.RegistryHive.PerformanceData
                RootKey = Microsoft.Win32.Registry.PerformanceData
            Case Microsoft.Win32.RegistryHive.Users
                RootKey = Microsoft.Win32.Registry.Users
        End Select
        Try
            ' OpenSubKey opens the key read-only, and a missing key returns Nothing rather than
            ' throwing.
            Dim KeyTemp As Microsoft.Win32.RegistryKey = RootKey.OpenSubKey(Key)
            If Not KeyTemp Is Nothing Then
                ' GetValue returns Nothing for a missing value name; the implicit conversion to
                ' String keeps it as Nothing.
                ModePresent = KeyTemp.GetValue(ValueName)
            End If
        Catch errTemp As Exception
            ErrInfo = errTemp.Message
        Finally
            ' In VB a Nothing string equals "", so both a missing key and a missing value set the
            ' default message. A caller passing a non-empty ErrInfo keeps its own text.
            If ErrInfo = "" And ModePresent = "" Then
                ErrInfo = "No value found for requested registry key"
            End If
        End Try
        Return ModePresent
    End Function
    ''' <summary>
    ''' Asks the database at PublicVariables.CnString for its engine's product version; an error
    ''' shows a message and returns an empty string.
    ''' </summary>
    Public Shared Function SQLServer_Version() As String
        Dim Result As String = ""
        Try
            Dim SQL_ As String = ""

            SQL_ += "SELECT SERVERPROPERTY ('ProductVersion') AS ProductVersion" & vbCrLf
            Dim dt As DataTable = SQL_Direct.ReturnDataset(PublicVariables.CnString, SQL_, "Table1").Tables(0)

            If dt.Rows.Count > 0 Then
                ' Only the first column of the first row is read, trimmed to a plain version
                ' string.
                Result = WelmeviaValidation.Validating.GetStringValue(dt.Rows(0)(0), "").Trim()
            End If

        Catch ex As Exception
            Msg.Err(ex.Message, "خطا")
        End Try

        Return Result
    End Function
    ''' <summary>
    ''' Validates a 10-digit national code by its check digit; on failure the specific reason is
    ''' optionally shown when IsShowMsg_ is set.
    ''' </summary>
    Public Shared Function Is_NationalCode_Valid(value_ As String, ByVal IsShowMsg_ As Boolean) As Boolean
        Dim Result As Boolean = False
        Dim Err As String = ""
        value_ = value_.Trim
        ' Every failure branch sets Err and jumps to Label_1, leaving Result False.
        If value_.Length <> 10 Then
            Err = "کد ملی صحیح نیست" + vbCrLf +
                  vbCrLf +
                  "طول کد ملی باید ده رقم باشد"
            GoTo Label_1
        End If

        ' IsNumeric alone would also accept signs or a decimal point, so the per-character loop
        ' below enforces plain digits.
        If Not IsNumeric(value_) Then
            Err = "کد ملی صحیح نیست"
            GoTo Label_1
        End If

        For p As Integer = 0 To value_.Length - 1
            If Not ("0123456789".Contains(value_(p))) Then
                Err = "کد ملی صحیح نیست"
                GoTo Label_1
            End If
        Next

        ' Codes made of one repeated digit are rejected before the checksum, since some of them
        ' would otherwise pass it.
        If value_ = "0000000000" Or
            value_ = "1111111111" Or
            value_ = "2222222222" Or
            value_ = "3333333333" Or
            value_ = "4444444444" Or
            value_ = "5555555555" Or
            value_ = "6666666666" Or
            value_ = "7777777777" Or
            value_ = "8888888888" Or
            value_ = "9999999999" Then
            Err = "کد ملی صحیح نیست" + vbCrLf +
                  vbCrLf +
                  "صحت این کد بر اساس الگوریتم کد ملی تایید نشد"
            GoTo Label_1
        End If

        ' d9 is the check digit; d0–d8 are weighted 10 down to 2 in the sum.
        Dim d0 As Integer = CInt(value_(0).ToString)
        Dim d1 As Integer = CInt(value_(1).ToString)
        Dim d2 As Integer = CInt(value_(2).ToString)
        Dim d3 As Integer = CInt(value_(3).ToString)
        Dim d4 As Integer = CInt(value_(4).ToString)
        Dim d5 As Integer = CInt(value_(5).ToString)
        Dim d6 As Integer = CInt(value_(6).ToString)
        Dim d7 As Integer = CInt(value_(7).ToString)
        Dim d8 As Integer = CInt(value_(8).ToString)
        Dim d9 As Integer = CInt(value_(9).ToString)

        ' Example "0012345679": 1·8 + 2·7 + 3·6 + 4·5 + 5·4 + 6·3 + 7·2 = 112.
        Dim Jam As Integer = (d0 * 10) + (d1 * 9) + (d2 * 8) + (d3 * 7) + (d4 * 6) + (d5 * 5) + (d6 * 4) + (d7 * 3) + (d8 * 2)
        Dim Mod_ As Integer = Jam Mod 11
        ' A remainder of 0 or 1 is itself the check digit; otherwise it is 11 minus the remainder.
        ' For 112, 112 Mod 11 = 2, so d9 must be 9.
        If Mod_ < 2 Then
            'D9 = Mod
            If d9 <> Mod_ Then
                Err = "کد ملی صحیح نیست" + vbCrLf +
                      vbCrLf +
                      "صحت این کد بر اساس الگوریتم کد ملی تایید نشد"
                GoTo Label_1
            End If
        Else
            'D9 = 11 - Mod
            If d9 <> 11 - Mod_ Then
                Err = "کد ملی صحیح نیست" + vbCrLf +
                      vbCrLf +
                      "صحت این کد بر اساس الگوریتم کد ملی تایید نشد"
                GoTo Label_1
            End If
        End If

        Result = True

' The shared exit point shows Err only when a message was requested and validation failed.
Label_1:
        If IsShowMsg_ And Not Result Then
            Msg.Err(Err, "خطا")
        End If

        Return Result
    End Function

    ''' <summary>
    ''' Returns the days left in a 365-day support period that starts at the Shamsi date stored in
    ''' the registry, as text. The result is empty when the value is missing or not a valid date.
    ''' </summary>
    Public Shared Function ReturnSupportRemainedDays() As String
        Dim result As String = ""
        Try
            ' The value is read through RegValue from the current user's hive; a missing value
            ' comes back empty and then fails Test_Date below.
            Dim value As String = WelmeviaValidation.Validating.GetStringValue(RegValue(RegistryHive.CurrentUser, PublicVariables.RegisteryKeyLocationToRead, "SupportStartFDate"), "")

            value = value.Trim
            If FarsiDate.Test_Date(value) = "" Then
                Dim miladi As DateTime = FarsiDate.En_Date(value)
                Dim end_miladi As DateTime
                ' The period is a fixed 365 days from the start date, whatever the calendar year's
                ' length.
                end_miladi = miladi.AddDays(365)

                ' The day count can be negative after the period ends; e.g. a start 300 days ago
                ' gives "65", and one 400 days ago gives "-35".
                result = DateDiff(DateInterval.Day, Date.Today, end_miladi).ToString
            End If

        Catch ex As Exception
            Msg.Err(ex.Message, "خطا")
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Builds a random 10-digit code that starts with the given prefix and ends with a check digit
    ''' computed like Is_NationalCode_Valid's, so the result passes that checksum.
    ''' </summary>
    Public Shared Function Create_Fake_NationalCode(First_Three_Digit_ As String) As String
        Dim result As String = ""
        Try
            ' A one- or two-character prefix is zero-padded to three, e.g. "7" becomes "007".
            If First_Three_Digit_.Length = 1 Then
                First_Three_Digit_ = "00" + First_Three_Digit_
            End If
            If First_Three_Digit_.Length = 2 Then
                First_Three_Digit_ = "0" + First_Three_Digit_
            End If
            result = First_Three_Digit_
            Dim Jam As Integer = 0
            Dim Multipler As Integer = 10

            ' The prefix digits take weights 10, 9 and 8; for "007" that is 7·8 = 56.
            For p As Integer = 0 To 2
                Dim digit As Integer = CInt(First_Three_Digit_.Substring(p, 1))
                Jam = Jam + (digit * Multipler)
                Multipler = Multipler - 1
            Next

            ' Six random digits follow, with weights 7 down to 2, continuing the same weighting as
            ' the validator.
            For p As Integer = 1 To 6
                Randomize()
                ' Int(9 * Rnd()) ranges from 0 to 8.
                Dim digit As Integer = Int(9 * Rnd())
                result = result + digit.ToString
                Jam = Jam + (digit * Multipler)
                Multipler = Multipler - 1
            Next

            ' Same rule as the validator: a remainder of 0 or 1 is used directly, otherwise 11
            ' minus the remainder.
            Dim rem_ As Integer = Jam Mod 11
            Dim last_digit_ As Integer = 0
            Select Case rem_
                Case 0, 1
                    last_digit_ = rem_
                Case Is >= 2
                    last_digit_ = 11 - rem_
            End Select

            ' On a parse failure, such as a non-digit prefix, the catch returns whatever was built
            ' so far, which may be just the padded prefix.
            result = result + last_digit_.ToString
        Catch ex As Exception

        End Try

        Return result
    End Function
    ''' <summary>
    ''' Converts a bitmap to an Icon, optionally first making one colour transparent.
    ''' </summary>
    Public Shared Function BitmapToIcon(ByVal img As Bitmap, ByVal makeTransparent As Boolean,
                  ByVal colorToMakeTransparent As Color) As Icon
        If makeTransparent = True Then
            ' MakeTransparent alters the caller's bitmap in place, not a copy.
            img.MakeTransparent(colorToMakeTransparent)
        End If
        ' GetHicon creates a native icon handle from the bitmap, and the returned Icon wraps that
        ' handle.
        Dim hIcon As IntPtr = img.GetHicon()
        Return Icon.FromHandle(hIcon)
    End Function
    ''' <summary>
    ''' Writes the grid's visible columns and all rows to a CSV file, overwriting any existing file,
    ''' then reports success or the error message.
    ''' </summary>
    Public Shared Sub ExportGridToCSV(dgv As Janus.Windows.GridEX.GridEX, filePath As String)
        Try
            ' The True argument makes the writer emit a UTF-8 byte-order mark at the start of the
            ' file.
            Dim encoding As New UTF8Encoding(True)

            ' A text holding a comma, a quote or a line break is quoted, its quotes doubled.
            Dim Quote_ = Function(Text_ As String) If(Text_.IndexOfAny(New Char() {","c, """"c, ControlChars.Cr, ControlChars.Lf}) >= 0, """" & Text_.Replace("""", """""") & """", Text_)
            ' Records the index of the last visible column so no comma follows it; -1 when none
            ' are visible.
            Dim LastVisible_ As Integer = -1
            For col As Integer = 0 To dgv.CurrentTable.Columns.Count - 1
                If dgv.CurrentTable.Columns(col).Visible Then LastVisible_ = col
            Next
            Using writer As New StreamWriter(filePath, False, encoding)
                ' نوشتن عناوین ستون‌ها
                For col As Integer = 0 To dgv.CurrentTable.Columns.Count - 1
                    If dgv.CurrentTable.Columns(col).Visible Then
                        writer.Write(Quote_(dgv.CurrentTable.Columns(col).Caption))
                        ' Separators are written after each visible column except the last, so
                        ' hidden columns between visible ones add no empty fields.
                        If col < LastVisible_ Then writer.Write(",")
                    End If
                Next
                writer.WriteLine()

                ' نوشتن داده‌ها
                For row As Integer = 0 To dgv.RowCount - 1
                    ' Cells are read by the same column index as the header, which keeps each
                    ' value under its caption.
                    For col As Integer = 0 To dgv.CurrentTable.Columns.Count - 1
                        If dgv.CurrentTable.Columns(col).Visible Then
                            ' A Nothing cell becomes an empty field, and a value containing a
                            ' comma, quote or line break is quoted, e.g. a"b becomes "a""b".
                            Dim cellValue As String = If(dgv.GetRow(row).Cells(col).Value IsNot Nothing, dgv.GetRow(row).Cells(col).Value.ToString, "")
                            ' جایگزینی ویرگول‌ها و نقل‌قول‌های داخلی برای جلوگیری از اشتباهات
                            writer.Write(Quote_(cellValue))
                            If col < LastVisible_ Then writer.Write(",")
                        End If
                    Next
                    writer.WriteLine()
                Next
            End Using
            ' The success message is reached only if the whole file was written without an
            ' exception.
            Msg.Info("فایل با موفقیت ایجاد شد.", "تهیه فایل CSV")
        Catch ex As Exception
            Msg.Err(ex.Message, "تهیه فایل CSV")
        End Try
    End Sub

End Class
End Namespace
