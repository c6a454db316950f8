' Reads hardware identifiers through WMI (processor, baseboard, logical disk and network adapter)
' and turns them into a numeric machine serial. Each WMI getter swallows exceptions and returns an
' empty string or a partial result, so the serial builders test for blank results and substitute
' fallbacks. ToSerial folds a string into a position-weighted number, and
' Invalid_PcSerial_To_Blank discards identifiers made of one repeated character. GetPc_Serial
' tries the sources in turn until one is usable, while the Combined variants join several hashed
' sources and a suffix with dashes.
Imports System.Management
Imports System.Io
Public Class clsComputerInfo

    ''' <summary>
    ''' Queries every Win32_Processor instance and keeps the processorId of the last one enumerated;
    ''' on any error, including a null property, it returns what was read so far, or an empty
    ''' string.
    ''' </summary>
    Public Shared Function GetProcessorId() As String
        Dim strProcessorId As String = String.Empty
        Try
            Dim query As SelectQuery = New SelectQuery("Win32_processor")
            Dim search As ManagementObjectSearcher = New ManagementObjectSearcher(query)
            Dim info As ManagementObject
            For Each info In search.Get()
                strProcessorId = info("processorId").ToString()
            Next

        Catch ex As Exception

        End Try
        Return strProcessorId
    End Function

    ''' <summary>
    ''' Same enumeration as GetProcessorId, but returns the last processor's Name, which
    ''' GetPc_Serial_Combined uses as model text.
    ''' </summary>
    Public Shared Function GetProcessor_Model() As String
        Dim strProcessorId As String = String.Empty
        Try
            Dim query As SelectQuery = New SelectQuery("Win32_processor")
            Dim search As ManagementObjectSearcher = New ManagementObjectSearcher(query)
            Dim info As ManagementObject
            For Each info In search.Get()
                strProcessorId = info("Name").ToString()
            Next

        Catch ex As Exception

        End Try
        Return strProcessorId
    End Function

    ''' <summary>
    ''' Returns the MAC address of the first IP-enabled adapter with its colons removed, or an empty
    ''' string when none is found or WMI fails.
    ''' </summary>
    Public Shared Function GetMACAddress() As String

        Dim strMac As String = String.Empty
        Try

            Dim mc As ManagementClass = New ManagementClass("Win32_NetworkAdapterConfiguration")
            Dim moc As ManagementObjectCollection = mc.GetInstances()
            Dim mo As ManagementObject

            ' Only the first adapter with IPEnabled true supplies the MAC; once strMac is set,
            ' later instances are skipped entirely.
            For Each mo In moc
                If strMac.Equals(String.Empty) Then
                    If CType(mo("IPEnabled"), Boolean) Then
                        strMac = mo("MacAddress").ToString()
                    End If
                    mo.Dispose()
                End If
                ' Colons are stripped on each pass, so "00:1A:2B" becomes "001A2B"; repeating this
                ' on an already stripped value changes nothing.
                strMac = strMac.Replace(":", String.Empty)
            Next
        Catch ex As Exception

        End Try

        Return strMac
    End Function


    ''' <summary>
    ''' Reads the volume serial of the given drive letter, passed without a colon, and returns an
    ''' empty string if the disk or property is unavailable.
    ''' </summary>
    Public Shared Function GetVolumeSerial(Optional ByVal strDriveLetter As String = "C") As String
        Dim strSerialNet As String = String.Empty
        Try
            ' Builds the WMI path win32_logicaldisk.deviceid="C:" for the default letter; Get()
            ' must run before the property is read so the instance is loaded.
            Dim disk As ManagementObject = New ManagementObject(String.Format("win32_logicaldisk.deviceid=""{0}:""", strDriveLetter))
            disk.Get()
            strSerialNet = disk("VolumeSerialNumber").ToString()
        Catch ex As Exception

        End Try
        Return strSerialNet
    End Function


    ''' <summary>
    ''' Returns the SerialNumber of the last Win32_BaseBoard instance, or an empty string on
    ''' failure; GetPc_Serial tries this source first.
    ''' </summary>
    Public Shared Function GetMotherBoardID() As String

        Dim strMotherBoardID As String = String.Empty
        Try
            Dim query As SelectQuery = New SelectQuery("Win32_BaseBoard")
            Dim search As ManagementObjectSearcher = New ManagementObjectSearcher(query)
            Dim info As ManagementObject
            For Each info In search.Get()
                strMotherBoardID = info("SerialNumber").ToString()
            Next

        Catch ex As Exception

        End Try
        Return strMotherBoardID
    End Function


    ''' <summary>
    ''' Returns the last baseboard's Product text, which GetPc_Serial_Combined hashes together with
    ''' the processor name.
    ''' </summary>
    Public Shared Function GetMotherBoard_Model() As String

        Dim strMotherBoardID As String = String.Empty
        Try
            Dim query As SelectQuery = New SelectQuery("Win32_BaseBoard")
            Dim search As ManagementObjectSearcher = New ManagementObjectSearcher(query)
            Dim info As ManagementObject
            For Each info In search.Get()
                strMotherBoardID = info("Product").ToString()
            Next

        Catch ex As Exception

        End Try
        Return strMotherBoardID
    End Function

    ''' <summary>
    ''' Folds the string into a number by doubling the running total and adding twice the
    ''' character's value times its 1-based position. Digits count as 0-9, letters A-Z in any case
    ''' count as 10-35, and any other character adds nothing but still advances the position. For
    ''' "A1": after A the total is 0+0+10*2=20; after 1 it is 20+20+1*4=44, so "44" is returned. An
    ''' empty string returns "0".
    ''' </summary>
    Public Shared Function ToSerial(ByVal value As String) As String

        Dim result As Long = 0
        Dim pos As Integer = 1

        For Each c As Char In value
            If Char.IsDigit(c) Then
                ' result += result + x means result = 2*result + x, so the weight of each earlier
                ' character doubles with every later character.
                result += result + (Integer.Parse(c) * (pos * 2))
            ElseIf Char.IsLetter(c) Then
                Select Case c.ToString().ToUpper()
                    Case "A"
                        result += result + (10 * (pos * 2))
                    Case "B"
                        result += result + (11 * (pos * 2))
                    Case "C"
                        result += result + (12 * (pos * 2))
                    Case "D"
                        result += result + (13 * (pos * 2))
                    Case "E"
                        result += result + (14 * (pos * 2))
                    Case "F"
                        result += result + (15 * (pos * 2))
                    Case "G"
                        result += result + (16 * (pos * 2))
                    Case "H"
                        result += result + (17 * (pos * 2))
                    Case "I"
                        result += result + (18 * (pos * 2))
                    Case "J"
                        result += result + (19 * (pos * 2))
                    Case "K"
                        result += result + (20 * (pos * 2))
                    Case "L"
                        result += result + (21 * (pos * 2))
                    Case "M"
                        result += result + (22 * (pos * 2))
                    Case "N"
                        result += result + (23 * (pos * 2))
                    Case "O"
                        result += result + (24 * (pos * 2))
                    Case "P"
                        result += result + (25 * (pos * 2))
                    Case "Q"
                        result += result + (26 * (pos * 2))
                    Case "R"
                        result += result + (27 * (pos * 2))
                    Case "S"
                        result += result + (28 * (pos * 2))
                    Case "T"
                        result += result + (29 * (pos * 2))
                    Case "U"
                        result += result + (30 * (pos * 2))
                    Case "V"
                        result += result + (31 * (pos * 2))
                    Case "W"
                        result += result + (32 * (pos * 2))
                    Case "X"
                        result += result + (33 * (pos * 2))
                    Case "Y"
                        result += result + (34 * (pos * 2))
                    Case "Z"
                        result += result + (35 * (pos * 2))
                End Select
            End If
            pos += 1
        Next

        ' The Long is returned as its decimal digits through implicit conversion to the String
        ' return type.
        Return result

    End Function

    ''' <summary>
    ''' Returns value unchanged when at least one character differs from the first, and an empty
    ''' string when every character repeats it: "0000" and "FFFF" give "", while "1121" stays
    ''' "1121". A single character or blank input also gives "".
    ''' </summary>
    Public Shared Function Invalid_PcSerial_To_Blank(ByVal value As String) As String
        Dim final_val As String = ""

        If value.Trim.Length > 0 Then
            Dim x As String = value.Substring(0, 1)
            ' Indexes the untrimmed value only up to the trimmed length, so callers pass already
            ' trimmed text.
            For i As Integer = 0 To value.Trim.Length - 1
                If value.Substring(i, 1) <> x Then
                    final_val = value
                    Exit For
                End If
            Next
        End If

        Return final_val

    End Function

    ''' <summary>
    ''' Tries the motherboard serial, then the processor ID, then the C: volume serial, then the MAC
    ''' address, accepting each only if it is non-blank and not one repeated character; the value
    ''' that survives is hashed by ToSerial. If every source fails, ToSerial("") yields "0".
    ''' </summary>
    Public Shared Function GetPc_Serial()
        Dim final_value As String = ""
        final_value = GetMotherBoardID().Trim
        final_value = Invalid_PcSerial_To_Blank(final_value)
        If final_value.Trim.Length = 0 Then final_value = GetProcessorId().Trim
        final_value = Invalid_PcSerial_To_Blank(final_value)
        If final_value.Trim.Length = 0 Then final_value = GetVolumeSerial("C").Trim
        final_value = Invalid_PcSerial_To_Blank(final_value)
        If final_value.Trim.Length = 0 Then final_value = GetMACAddress()
        final_value = Invalid_PcSerial_To_Blank(final_value)
        final_value = ToSerial(final_value)
        Return final_value
    End Function

    ''' <summary>
    ''' Joins four parts with dashes: the hashed motherboard serial, the hashed processor ID, the
    ''' unhashed command-prompt baseboard serial, and the suffix.
    ''' </summary>
    Public Shared Function GetPc_Serial_Combined_Old()
        Dim autoGenPassword As String = "11718533"
        Dim M As String = GetMotherBoardID().Trim
        ' A blank source is replaced by fixed text and adds "11" (motherboard) or "22" (processor)
        ' to the suffix, so when both are missing the base suffix is followed by "1122".
        If M.Trim.Length = 0 Then M = "JANEDOE" : autoGenPassword &= "11"
        Dim P As String = GetProcessorId().Trim
        If P.Trim.Length = 0 Then P = "EXAMPLECORP" : autoGenPassword &= "22"
        Dim M2 As String = Get_Motherboard_SerialNumber_by_CommandPrompt()
        Return ToSerial(M) & "-" & ToSerial(P) & "-" & M2 & "-" & autoGenPassword
    End Function


    ''' <summary>
    ''' Produces four dash-separated parts: motherboard serial, processor ID, the two model names
    ''' hashed together, then the suffix. IsPOS_ asks for the POS program's serial: the same parts
    ''' marked "POS-", so that the ERP and the POS serials of one machine differ.
    ''' </summary>
    Public Shared Function GetPc_Serial_Combined(Optional ByVal IsPOS_ As Boolean = False)
        Dim autoGenPassword As String = "11718533"
        Dim M As String = GetMotherBoardID().Trim
        ' Missing motherboard or processor IDs take fixed substitutes and add "11" or "22" to the
        ' suffix; the model fallbacks below leave the suffix unchanged.
        If M.Trim.Length = 0 Then M = "565872214" : autoGenPassword &= "11"
        Dim P As String = GetProcessorId().Trim
        If P.Trim.Length = 0 Then P = "699321598" : autoGenPassword &= "22"
        Dim M2 As String = GetMotherBoard_Model().Trim
        If M2.Trim.Length = 0 Then M2 = "152354"
        Dim P2 As String = GetProcessor_Model().Trim
        If P2.Trim.Length = 0 Then P2 = "464257"

        ' The two model names are concatenated before hashing, so together they form the single
        ' third part.
        Return If(IsPOS_, "POS-", "") & ToSerial(M) & "-" & ToSerial(P) & "-" & ToSerial(M2 & P2) & "-" & autoGenPassword
    End Function


    ''' <summary>
    ''' Writes a one-line batch file running "wmic baseboard get serialnumber" to the temp folder,
    ''' runs it with redirected output and returns the last output line; "820" is returned if
    ''' anything throws.
    ''' </summary>
    Private Shared Function Get_Motherboard_SerialNumber_by_CommandPrompt() As String
        Dim M2 As String = "820"
        Dim ERPDataDir As String = ""
        Try
            ERPDataDir = My.Computer.FileSystem.SpecialDirectories.Temp & "\" & "baseboard_serialnumber.bat"
            IO.File.WriteAllText(IO.Path.GetTempPath & "baseboard_serialnumber.bat", "wmic baseboard get serialnumber")
            Dim proc As New Process With {
                .StartInfo = New ProcessStartInfo With {
                    .FileName = ERPDataDir,
                    .UseShellExecute = False,
                    .RedirectStandardOutput = True
                }
            }
            proc.Start()
            ' The process is waited on before its output is read; the text is then split into
            ' lines and each line is trimmed, which removes leftover line-break characters.
            proc.WaitForExit()
            Dim output = proc.StandardOutput.ReadToEnd.Trim()
            Dim result() As String = output.Trim.Split(vbCrLf)
            For i = LBound(result) To UBound(result)
                result(i) = result(i).Trim
            Next
            ' wmic prints a header line before the value, so the last line holds the serial.
            M2 = result(UBound(result))
        Catch ex As Exception
        End Try
        Return M2
    End Function

End Class
