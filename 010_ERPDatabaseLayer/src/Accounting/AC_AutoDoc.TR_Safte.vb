' Generates automatic accounting detail rows for safte records in an existing document header.
' Each function reads a safte header, either directly or through a safte detail row, and resolves
' two account-tree ids from its guaranty type and guaranty counterpart type. It then looks up the
' person's float account and inserts a mirrored pair of AC_DocD rows. In receive/pay mode the rows
' are tagged with the TR_RecPayH record and a type taken from that record; otherwise they carry a
' fixed safte type and the safte record's own id. On failure each function returns False and
' leaves its reason in the shared Err_ object.
Option Explicit On

Imports System.Data.SqlClient
Imports System.Data
Imports Microsoft.VisualBasic
Imports WelmeviaLibrary.WelmeviaValidation.Validating
Imports ERP_Common
Imports ERP_Common.PublicVariables
Imports ERP_Common.Enums
Imports ERP_DatabaseLayer.General
Imports ERP_DatabaseLayer.General.Functions

Namespace Accounting
Partial Public Class AC_AutoDoc
#Region "Treasury"

#Region "Saftes"

#Region "TR_SafteH"

    ''' <summary>
    ''' Posts the receipt of a safte into document AC_DocH_ID_ and returns True only when both rows
    ''' were written, or when a mode other than INSERT was passed after every lookup succeeded.
    ''' TR_RecPayH_ID_ is read only when TR_RecPayH_Mode is True.
    ''' </summary>
    Public Function TR_SafteH_1(ByVal TR_SafteH_ID_ As Long, ByVal AC_DocH_ID_ As Long, ByVal AutoDocMode_ As AutoDocMode, ByVal TR_RecPayH_Mode As Boolean, ByVal TR_RecPayH_ID_ As Long) As Boolean
        ' Starts as False so that every Exit Function and the Catch branch return failure; it
        ' becomes True only at the end of the Try block.
        Dim _Result As Boolean = False

        Try

            '--------------------------------------------------Values--------------------------------------------------
            Dim _Tot As Decimal = 0
            Dim _TR_GuarantyType_ID As Long = -1
            Dim _TR_GuarantyTypeObverse_ID As Long = -1
            Dim _Serial As String = ""
            Dim _Seri As String = ""
            Dim _GN_Person_ID As Long = -1
            '--------------------------------------------------TR_SafteH--------------------------------------------------
            Dim _TR_SafteH As New Treasury.TR_SafteH
            ' Reads the safte header by its row id. Every later step depends on the guaranty
            ' types, serial, amount and person taken from this row.
            Dim _TR_SafteH_DataTable As DataTable = _TR_SafteH.Select_By_RowID(TR_SafteH_ID_)
            If _TR_SafteH_DataTable.Rows.Count > 0 Then
                ' GetNumericValue with -1 as the default means a missing or null column becomes
                ' -1. The account-tree lookups below then receive -1 as the guaranty type.
                _TR_GuarantyType_ID = CLng(GetNumericValue(_TR_SafteH_DataTable.Rows(0)("TR_GuarantyType_ID"), -1))
                _TR_GuarantyTypeObverse_ID = CLng(GetNumericValue(_TR_SafteH_DataTable.Rows(0)("TR_GuarantyTypeObverse_ID"), -1))
                _Serial = GetStringValue(_TR_SafteH_DataTable.Rows(0)("Serial"), "")
                _Seri = GetStringValue(_TR_SafteH_DataTable.Rows(0)("Seri"), "")
                ' _Tot is the single amount used for both rows. A null Tot column yields -1, and
                ' both rows would then carry -1.
                _Tot = GetNumericValue(_TR_SafteH_DataTable.Rows(0)("Tot"), -1)
                _GN_Person_ID = CLng(GetNumericValue(_TR_SafteH_DataTable.Rows(0)("GN_Person_ID"), -1))
            Else
                ' A missing safte header stops the posting before any row is written, and the
                ' function returns False with this message in Err_.ErrDesc.
                Err_.ErrDesc = "سفته دریافتی یافت نشد"
                Exit Function
            End If
            '--------------------------------------------------AC_AccountTree--------------------------------------------------
            Dim _AC_AccountTree_ForOtherParts As New AC_AccountTree_ForOtherParts
            ' Resolves the first account-tree id from the fixed key 8 and the guaranty type. A
            ' result of -1 is treated as not found, and nothing has been inserted at that point.
            Dim _AC_AccountTree_1_ID As Long = _AC_AccountTree_ForOtherParts.Get_AC_AccountTree_ID(8, _TR_GuarantyType_ID)
            If _AC_AccountTree_1_ID = -1 Then
                Err_.ErrDesc = "سر فصل مربوط به اسناد انتظامی نوع تضمین یافت نشد"
                Exit Function
            End If

            ' Resolves the second account-tree id from the fixed key 9 and the guaranty
            ' counterpart type, with the same -1 not-found rule as the first lookup.
            Dim _AC_AccountTree_2_ID As Long = _AC_AccountTree_ForOtherParts.Get_AC_AccountTree_ID(9, _TR_GuarantyTypeObverse_ID)
            If _AC_AccountTree_2_ID = -1 Then
                Err_.ErrDesc = "سر فصل مربوط به طرف حساب انتظامی نوع طرف تضمین یافت نشد"
                Exit Function
            End If
            '--------------------------------------------------AC_AccountFloat--------------------------------------------------
            Dim _AC_AccountFloat_ID As Long = -1
            Dim _GN_Person As New GN_Person
            ' The float account comes from the safte's person. Unlike the account-tree lookups, a
            ' missing person is not an error: the float id stays -1 and is passed on as is.
            Dim _GN_Person_DataTable As DataTable = _GN_Person.Select_By_RowID(_GN_Person_ID)
            If _GN_Person_DataTable.Rows.Count > 0 Then
                _AC_AccountFloat_ID = CLng(GetNumericValue(_GN_Person_DataTable.Rows(0)("AC_AccountFloat_ID"), -1))
            End If
            '--------------------------------------------------AC_DocD--------------------------------------------------
            Dim _AC_Fix_AutoDoc As Enums.AC_Fix_AutoDoc = Nothing
            Dim _DocNo As Long = -1
            Dim _TR_Fix_RecPayType_ID As Integer = -1
            Dim _TR_Fix_RecPayHType_ID As Integer = -1
            ' In receive/pay mode the row type is chosen from the TR_RecPayH record. If that
            ' record is missing, _TR_Fix_RecPayType_ID stays -1, and the Select below matches
            ' neither case.
            If TR_RecPayH_Mode = True Then
                Dim _TR_RecPayH As New Treasury.TR_RecPayH
                Dim _TR_RecPayH_DataTable As DataTable = _TR_RecPayH.Select_By_RowID(TR_RecPayH_ID_)
                If _TR_RecPayH_DataTable.Rows.Count > 0 Then
                    _DocNo = CLng(GetNumericValue(_TR_RecPayH_DataTable.Rows(0)("DocNo"), -1))
                    _TR_Fix_RecPayType_ID = CInt(GetNumericValue(_TR_RecPayH_DataTable.Rows(0)("TR_Fix_RecPayType_ID"), -1))
                    _TR_Fix_RecPayHType_ID = CInt(GetNumericValue(_TR_RecPayH_DataTable.Rows(0)("TR_Fix_RecPayHType_ID"), -1))
                End If
                ' Maps the receive/pay type to an AC_Fix_AutoDoc value. Any type other than the
                ' two listed leaves _AC_Fix_AutoDoc at the enum's default value.
                Select Case _TR_Fix_RecPayType_ID
                    Case Fix_TR_RecPayType.Rasid_Daryafti
                        '----------------------------------------
                        Dim _CashDescription As String = _
                        "رسید دریافت شماره " & _DocNo.ToString & " "
                        _AC_Fix_AutoDoc = Enums.AC_Fix_AutoDoc.TR_RecPayH_Daryafti
                    Case Fix_TR_RecPayType.Eelamiyeh_Pardakhti
                        '----------------------------------------
                        Dim _CashDescription As String = _
                        "اعلامیه پرداخت شماره " & _DocNo.ToString & " "
                        _AC_Fix_AutoDoc = Enums.AC_Fix_AutoDoc.TR_RecPayH_Pardakhti
                End Select
            End If

            ' The detail writer is bound to the class's Transaction_ and Connection_. Both inserts
            ' below therefore run through that transaction and connection.
            Dim _AC_DocD As New AC_DocD(Transaction_, Connection_)
            Dim _SortInDocH As Long = 0
            Dim _SortInDocD As Integer = 0
            ' Outside receive/pay mode the rows get the fixed receipt type for a safte header,
            ' replacing the Nothing default.
            If TR_RecPayH_Mode = False Then
                _AC_Fix_AutoDoc = Enums.AC_Fix_AutoDoc.TR_SafteH_Daryafti_1
            End If
            Dim _Comment As String = ""
            Dim _Description As String = ""
            ' The description is the same for both rows: a fixed prefix, then the serial and the
            ' seri, each followed by a space. For example, serial 123 and seri A give the prefix
            ' plus "123 A ".
            _Description &= "دریافت سفته به سریال "
            _Description &= _Serial.ToString & " "
            _Description &= _Seri & " "
            Dim _AutoDocRecordID As Long = -1
            ' Links the rows back to their source record: the receive/pay header when the safte is
            ' posted as part of one, otherwise the safte header itself.
            If TR_RecPayH_Mode = True Then
                _AutoDocRecordID = TR_RecPayH_ID_
            Else
                _AutoDocRecordID = TR_SafteH_ID_
            End If

            ' AutoDocMode.INSERT is the only mode that writes rows. Any other value leaves the
            ' Select without action and the function returns True.
            Select Case AutoDocMode_
                Case AutoDocMode.INSERT
                    '--------------------------------------------------INSERT--------------------------------------------------
                    '----------------------------------------------------------------------------------------------------
                    '--------------------------------------------------safte_type_daryafti--------------------------------------------------
                    _Comment = Get_UniqueIdentifier.ToString
                    ' A new header-level sort value is requested before each insert, not once per
                    ' call. The per-call counter below restarts at 0, so the two rows get 1 and 2.
                    _SortInDocH = _AC_DocD.Get_New_SortInDocH(AC_DocH_ID_)
                    _SortInDocD = _SortInDocD + 1
                    ' The first row uses the guaranty-type account with no float. _Tot goes in the
                    ' first amount argument and 0 in the second. Each row gets a fresh unique
                    ' identifier in its comment. If Insert_ returns False the function exits
                    ' before the second row is written.
                    If _AC_DocD.Insert_(AC_DocH_ID_, _AC_AccountTree_1_ID, -1, -1, -1, Enums.GN_Fix_Systems.SanadeAnzebati, _Tot, 0, _SortInDocH, _AC_Fix_AutoDoc, _AutoDocRecordID, _SortInDocD, _Description, _Comment, True) = False Then
                        Exit Function
                    End If
                    '--------------------------------------------------safte_hoviat_daryafti--------------------------------------------------
                    _Comment = Get_UniqueIdentifier.ToString
                    _SortInDocH = _AC_DocD.Get_New_SortInDocH(AC_DocH_ID_)
                    _SortInDocD = _SortInDocD + 1
                    ' The second row mirrors the first: the counterpart account with the person's
                    ' float, 0 first and _Tot second. With a Tot of 1,000,000, the pair is
                    ' (1,000,000, 0) on account 1 and (0, 1,000,000) on account 2.
                    If _AC_DocD.Insert_(AC_DocH_ID_, _AC_AccountTree_2_ID, _AC_AccountFloat_ID, -1, -1, Enums.GN_Fix_Systems.SanadeAnzebati, 0, _Tot, _SortInDocH, _AC_Fix_AutoDoc, _AutoDocRecordID, _SortInDocD, _Description, _Comment, True) = False Then
                        Exit Function
                    End If

                Case AutoDocMode.UPDATE
            End Select
            ' This is reached only when every lookup succeeded and, in INSERT mode, both inserts
            ' returned True.
            _Result = True

        Catch ex As Exception
            ' Any exception, including a failed CLng or CInt conversion or a database error, is
            ' recorded in Err_ with this routine's name, and the function returns False.
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = CStr(Err.Number)
            Err_.ErrRutine = "ERP_DatabaseLayer.Accounting.AC_AutoDoc.TR_SafteH_1"
        End Try

        Return _Result
    End Function

    ''' <summary>
    ''' Posts the payment of a safte. The lookups match TR_SafteH_1; only the not-found message, the
    ''' fixed row type and the description prefix differ, and the two rows are written in the
    ''' opposite order with the amount sides swapped.
    ''' </summary>
    Public Function TR_SafteH_2(ByVal TR_SafteH_ID_ As Long, ByVal AC_DocH_ID_ As Long, ByVal AutoDocMode_ As AutoDocMode, ByVal TR_RecPayH_Mode As Boolean, ByVal TR_RecPayH_ID_ As Long) As Boolean
        Dim _Result As Boolean = False

        Try

            '--------------------------------------------------Values--------------------------------------------------
            Dim _Tot As Decimal = 0
            Dim _TR_GuarantyType_ID As Long = -1
            Dim _TR_GuarantyTypeObverse_ID As Long = -1
            Dim _Serial As String = ""
            Dim _Seri As String = ""
            Dim _GN_Person_ID As Long = -1
            '--------------------------------------------------TR_SafteH--------------------------------------------------
            Dim _TR_SafteH As New Treasury.TR_SafteH
            Dim _TR_SafteH_DataTable As DataTable = _TR_SafteH.Select_By_RowID(TR_SafteH_ID_)
            If _TR_SafteH_DataTable.Rows.Count > 0 Then
                _TR_GuarantyType_ID = CLng(GetNumericValue(_TR_SafteH_DataTable.Rows(0)("TR_GuarantyType_ID"), -1))
                _TR_GuarantyTypeObverse_ID = CLng(GetNumericValue(_TR_SafteH_DataTable.Rows(0)("TR_GuarantyTypeObverse_ID"), -1))
                _Serial = GetStringValue(_TR_SafteH_DataTable.Rows(0)("Serial"), "")
                _Seri = GetStringValue(_TR_SafteH_DataTable.Rows(0)("Seri"), "")
                _Tot = GetNumericValue(_TR_SafteH_DataTable.Rows(0)("Tot"), -1)
                _GN_Person_ID = CLng(GetNumericValue(_TR_SafteH_DataTable.Rows(0)("GN_Person_ID"), -1))
            Else
                Err_.ErrDesc = "سفته پرداختی یافت نشد"
                Exit Function
            End If
            '--------------------------------------------------AC_AccountTree--------------------------------------------------
            Dim _AC_AccountTree_ForOtherParts As New AC_AccountTree_ForOtherParts
            Dim _AC_AccountTree_1_ID As Long = _AC_AccountTree_ForOtherParts.Get_AC_AccountTree_ID(8, _TR_GuarantyType_ID)
            If _AC_AccountTree_1_ID = -1 Then
                Err_.ErrDesc = "سر فصل مربوط به اسناد انتظامی نوع تضمین یافت نشد"
                Exit Function
            End If

            Dim _AC_AccountTree_2_ID As Long = _AC_AccountTree_ForOtherParts.Get_AC_AccountTree_ID(9, _TR_GuarantyTypeObverse_ID)
            If _AC_AccountTree_2_ID = -1 Then
                Err_.ErrDesc = "سر فصل مربوط به طرف حساب انتظامی نوع طرف تضمین یافت نشد"
                Exit Function
            End If
            '--------------------------------------------------AC_AccountFloat--------------------------------------------------
            Dim _AC_AccountFloat_ID As Long = -1
            Dim _GN_Person As New GN_Person
            Dim _GN_Person_DataTable As DataTable = _GN_Person.Select_By_RowID(_GN_Person_ID)
            If _GN_Person_DataTable.Rows.Count > 0 Then
                _AC_AccountFloat_ID = CLng(GetNumericValue(_GN_Person_DataTable.Rows(0)("AC_AccountFloat_ID"), -1))
            End If
            '--------------------------------------------------AC_DocD--------------------------------------------------
            Dim _AC_Fix_AutoDoc As Enums.AC_Fix_AutoDoc = Nothing
            Dim _DocNo As Long = -1
            Dim _TR_Fix_RecPayType_ID As Integer = -1
            Dim _TR_Fix_RecPayHType_ID As Integer = -1
            If TR_RecPayH_Mode = True Then
                Dim _TR_RecPayH As New Treasury.TR_RecPayH
                Dim _TR_RecPayH_DataTable As DataTable = _TR_RecPayH.Select_By_RowID(TR_RecPayH_ID_)
                If _TR_RecPayH_DataTable.Rows.Count > 0 Then
                    _DocNo = CLng(GetNumericValue(_TR_RecPayH_DataTable.Rows(0)("DocNo"), -1))
                    _TR_Fix_RecPayType_ID = CInt(GetNumericValue(_TR_RecPayH_DataTable.Rows(0)("TR_Fix_RecPayType_ID"), -1))
                    _TR_Fix_RecPayHType_ID = CInt(GetNumericValue(_TR_RecPayH_DataTable.Rows(0)("TR_Fix_RecPayHType_ID"), -1))
                End If
                Select Case _TR_Fix_RecPayType_ID
                    Case Fix_TR_RecPayType.Rasid_Daryafti
                        '----------------------------------------
                        Dim _CashDescription As String = _
                        "رسید دریافت شماره " & _DocNo.ToString & " "
                        _AC_Fix_AutoDoc = Enums.AC_Fix_AutoDoc.TR_RecPayH_Daryafti
                    Case Fix_TR_RecPayType.Eelamiyeh_Pardakhti
                        '----------------------------------------
                        Dim _CashDescription As String = _
                        "اعلامیه پرداخت شماره " & _DocNo.ToString & " "
                        _AC_Fix_AutoDoc = Enums.AC_Fix_AutoDoc.TR_RecPayH_Pardakhti
                End Select
            End If

            Dim _AC_DocD As New AC_DocD(Transaction_, Connection_)
            Dim _SortInDocH As Long = 0
            Dim _SortInDocD As Integer = 0
            ' Outside receive/pay mode the rows get the fixed payment type for a safte header.
            If TR_RecPayH_Mode = False Then
                _AC_Fix_AutoDoc = Enums.AC_Fix_AutoDoc.TR_SafteH_Pardakhti_1
            End If
            Dim _Comment As String = ""
            Dim _Description As String = ""
            _Description &= "پرداخت سفته به سریال "
            _Description &= _Serial.ToString & " "
            _Description &= _Seri & " "
            Dim _AutoDocRecordID As Long = -1
            If TR_RecPayH_Mode = True Then
                _AutoDocRecordID = TR_RecPayH_ID_
            Else
                _AutoDocRecordID = TR_SafteH_ID_
            End If

            Select Case AutoDocMode_
                Case AutoDocMode.INSERT
                    '--------------------------------------------------INSERT--------------------------------------------------
                    '----------------------------------------------------------------------------------------------------
                    '--------------------------------------------------safte_hoviat_pardakhti--------------------------------------------------
                    _Comment = Get_UniqueIdentifier.ToString
                    _SortInDocH = _AC_DocD.Get_New_SortInDocH(AC_DocH_ID_)
                    _SortInDocD = _SortInDocD + 1
                    ' For a payment the counterpart account with the person's float is written
                    ' first and takes _Tot in the first amount argument, the reverse of the
                    ' receipt posting.
                    If _AC_DocD.Insert_(AC_DocH_ID_, _AC_AccountTree_2_ID, _AC_AccountFloat_ID, -1, -1, Enums.GN_Fix_Systems.SanadeAnzebati, _Tot, 0, _SortInDocH, _AC_Fix_AutoDoc, _AutoDocRecordID, _SortInDocD, _Description, _Comment, True) = False Then
                        Exit Function
                    End If
                    '--------------------------------------------------safte_type_pardakhti--------------------------------------------------
                    _Comment = Get_UniqueIdentifier.ToString
                    _SortInDocH = _AC_DocD.Get_New_SortInDocH(AC_DocH_ID_)
                    _SortInDocD = _SortInDocD + 1
                    ' The guaranty-type account closes the pair with _Tot in the second amount
                    ' argument. With a Tot of 500, the rows are (500, 0) on account 2 and (0, 500)
                    ' on account 1.
                    If _AC_DocD.Insert_(AC_DocH_ID_, _AC_AccountTree_1_ID, -1, -1, -1, Enums.GN_Fix_Systems.SanadeAnzebati, 0, _Tot, _SortInDocH, _AC_Fix_AutoDoc, _AutoDocRecordID, _SortInDocD, _Description, _Comment, True) = False Then
                        Exit Function
                    End If

                Case AutoDocMode.UPDATE
            End Select
            _Result = True

        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = CStr(Err.Number)
            Err_.ErrRutine = "ERP_DatabaseLayer.Accounting.AC_AutoDoc.TR_SafteH_2"
        End Try

        Return _Result
    End Function
#End Region

#Region "TR_SafteD"

    ''' <summary>
    ''' Posts the return of a received safte, starting from a safte detail row instead of the
    ''' header. The row layout matches TR_SafteH_2, so it reverses the pair written by TR_SafteH_1
    ''' for the same safte.
    ''' </summary>
    Public Function TR_SafteD_1(ByVal TR_SafteD_ID_ As Long, ByVal AC_DocH_ID_ As Long, ByVal AutoDocMode_ As AutoDocMode, ByVal TR_RecPayH_Mode As Boolean, ByVal TR_RecPayH_ID_ As Long) As Boolean
        Dim _Result As Boolean = False

        Try

            '--------------------------------------------------Values--------------------------------------------------
            Dim _Tot As Decimal = 0
            Dim _TR_GuarantyType_ID As Long = -1
            Dim _TR_GuarantyTypeObverse_ID As Long = -1
            Dim _Serial As String = ""
            Dim _Seri As String = ""
            Dim _GN_Person_ID As Long = -1
            ' Holds the parent header id taken from the detail row. The header's guaranty types,
            ' amount and person then drive the posting.
            Dim _TR_SafteH_ID As Long = -1
            '--------------------------------------------------TR_SafteD--------------------------------------------------
            Dim _TR_SafteD As New Treasury.TR_SafteD
            ' The detail row supplies only its parent header id. If the detail row is missing, the
            ' function fails before reading the header.
            Dim _TR_SafteD_DataTable As DataTable = _TR_SafteD.Select_By_RowID(TR_SafteD_ID_)
            If _TR_SafteD_DataTable.Rows.Count > 0 Then
                _TR_SafteH_ID = CLng(GetNumericValue(_TR_SafteD_DataTable.Rows(0)("TR_SafteH_ID"), -1))
            Else
                Err_.ErrDesc = "عملیات سفته دریافتی یافت نشد"
                Exit Function
            End If
            '--------------------------------------------------TR_SafteH--------------------------------------------------
            Dim _TR_SafteH As New Treasury.TR_SafteH
            ' A detail row whose parent header cannot be found fails here with its own message, so
            ' either of the two reads can stop the posting.
            Dim _TR_SafteH_DataTable As DataTable = _TR_SafteH.Select_By_RowID(_TR_SafteH_ID)
            If _TR_SafteH_DataTable.Rows.Count > 0 Then
                _TR_GuarantyType_ID = CLng(GetNumericValue(_TR_SafteH_DataTable.Rows(0)("TR_GuarantyType_ID"), -1))
                _TR_GuarantyTypeObverse_ID = CLng(GetNumericValue(_TR_SafteH_DataTable.Rows(0)("TR_GuarantyTypeObverse_ID"), -1))
                _Serial = GetStringValue(_TR_SafteH_DataTable.Rows(0)("Serial"), "")
                _Seri = GetStringValue(_TR_SafteH_DataTable.Rows(0)("Seri"), "")
                _Tot = GetNumericValue(_TR_SafteH_DataTable.Rows(0)("Tot"), -1)
                _GN_Person_ID = CLng(GetNumericValue(_TR_SafteH_DataTable.Rows(0)("GN_Person_ID"), -1))
            Else
                Err_.ErrDesc = "سفته دریافتی یافت نشد"
                Exit Function
            End If
            '--------------------------------------------------AC_AccountTree--------------------------------------------------
            Dim _AC_AccountTree_ForOtherParts As New AC_AccountTree_ForOtherParts
            Dim _AC_AccountTree_1_ID As Long = _AC_AccountTree_ForOtherParts.Get_AC_AccountTree_ID(8, _TR_GuarantyType_ID)
            If _AC_AccountTree_1_ID = -1 Then
                Err_.ErrDesc = "سر فصل مربوط به اسناد انتظامی نوع تضمین یافت نشد"
                Exit Function
            End If

            Dim _AC_AccountTree_2_ID As Long = _AC_AccountTree_ForOtherParts.Get_AC_AccountTree_ID(9, _TR_GuarantyTypeObverse_ID)
            If _AC_AccountTree_2_ID = -1 Then
                Err_.ErrDesc = "سر فصل مربوط به طرف حساب انتظامی نوع طرف تضمین یافت نشد"
                Exit Function
            End If
            '--------------------------------------------------AC_AccountFloat--------------------------------------------------
            Dim _AC_AccountFloat_ID As Long = -1
            Dim _GN_Person As New GN_Person
            Dim _GN_Person_DataTable As DataTable = _GN_Person.Select_By_RowID(_GN_Person_ID)
            If _GN_Person_DataTable.Rows.Count > 0 Then
                _AC_AccountFloat_ID = CLng(GetNumericValue(_GN_Person_DataTable.Rows(0)("AC_AccountFloat_ID"), -1))
            End If
            '--------------------------------------------------AC_DocD--------------------------------------------------
            Dim _AC_Fix_AutoDoc As Enums.AC_Fix_AutoDoc = Nothing
            Dim _DocNo As Long = -1
            Dim _TR_Fix_RecPayType_ID As Integer = -1
            Dim _TR_Fix_RecPayHType_ID As Integer = -1
            If TR_RecPayH_Mode = True Then
                Dim _TR_RecPayH As New Treasury.TR_RecPayH
                Dim _TR_RecPayH_DataTable As DataTable = _TR_RecPayH.Select_By_RowID(TR_RecPayH_ID_)
                If _TR_RecPayH_DataTable.Rows.Count > 0 Then
                    _DocNo = CLng(GetNumericValue(_TR_RecPayH_DataTable.Rows(0)("DocNo"), -1))
                    _TR_Fix_RecPayType_ID = CInt(GetNumericValue(_TR_RecPayH_DataTable.Rows(0)("TR_Fix_RecPayType_ID"), -1))
                    _TR_Fix_RecPayHType_ID = CInt(GetNumericValue(_TR_RecPayH_DataTable.Rows(0)("TR_Fix_RecPayHType_ID"), -1))
                End If
                Select Case _TR_Fix_RecPayType_ID
                    Case Fix_TR_RecPayType.Rasid_Daryafti
                        '----------------------------------------
                        Dim _CashDescription As String = _
                        "رسید دریافت شماره " & _DocNo.ToString & " "
                        _AC_Fix_AutoDoc = Enums.AC_Fix_AutoDoc.TR_RecPayH_Daryafti
                    Case Fix_TR_RecPayType.Eelamiyeh_Pardakhti
                        '----------------------------------------
                        Dim _CashDescription As String = _
                        "اعلامیه پرداخت شماره " & _DocNo.ToString & " "
                        _AC_Fix_AutoDoc = Enums.AC_Fix_AutoDoc.TR_RecPayH_Pardakhti
                End Select
            End If

            Dim _AC_DocD As New AC_DocD(Transaction_, Connection_)
            Dim _SortInDocH As Long = 0
            Dim _SortInDocD As Integer = 0
            ' Outside receive/pay mode the rows get the fixed type for returning a safte.
            If TR_RecPayH_Mode = False Then
                _AC_Fix_AutoDoc = Enums.AC_Fix_AutoDoc.TR_SafteD_Pas_Dadan_1
            End If
            Dim _Comment As String = ""
            Dim _Description As String = ""
            ' The description uses the return prefix followed by the header's serial and seri,
            ' since the detail row supplies neither.
            _Description &= "عودت دادن سفته دریافتی به سریال "
            _Description &= _Serial.ToString & " "
            _Description &= _Seri & " "
            Dim _AutoDocRecordID As Long = -1
            If TR_RecPayH_Mode = True Then
                _AutoDocRecordID = TR_RecPayH_ID_
            Else
                ' Outside receive/pay mode the rows point to the safte detail row rather than its
                ' header, so each return operation is traced separately.
                _AutoDocRecordID = TR_SafteD_ID_
            End If

            Select Case AutoDocMode_
                Case AutoDocMode.INSERT
                    '--------------------------------------------------INSERT--------------------------------------------------
                    '----------------------------------------------------------------------------------------------------

                    '--------------------------------------------------safte_hoviat_pas_zadan--------------------------------------------------
                    _Comment = Get_UniqueIdentifier.ToString
                    _SortInDocH = _AC_DocD.Get_New_SortInDocH(AC_DocH_ID_)
                    _SortInDocD = _SortInDocD + 1
                    ' The counterpart account and float take _Tot in the first amount argument.
                    ' This is the opposite side from where TR_SafteH_1 placed them for the same
                    ' safte.
                    If _AC_DocD.Insert_(AC_DocH_ID_, _AC_AccountTree_2_ID, _AC_AccountFloat_ID, -1, -1, Enums.GN_Fix_Systems.SanadeAnzebati, _Tot, 0, _SortInDocH, _AC_Fix_AutoDoc, _AutoDocRecordID, _SortInDocD, _Description, _Comment, True) = False Then
                        Exit Function
                    End If
                    '--------------------------------------------------safte_type_pas_zadan--------------------------------------------------
                    _Comment = Get_UniqueIdentifier.ToString
                    _SortInDocH = _AC_DocD.Get_New_SortInDocH(AC_DocH_ID_)
                    _SortInDocD = _SortInDocD + 1
                    ' The guaranty-type account takes _Tot in the second amount argument. Together
                    ' with the receipt rows, this returns each account's two amount sides to equal
                    ' totals.
                    If _AC_DocD.Insert_(AC_DocH_ID_, _AC_AccountTree_1_ID, -1, -1, -1, Enums.GN_Fix_Systems.SanadeAnzebati, 0, _Tot, _SortInDocH, _AC_Fix_AutoDoc, _AutoDocRecordID, _SortInDocD, _Description, _Comment, True) = False Then
                        Exit Function
                    End If

                Case AutoDocMode.UPDATE
            End Select
            _Result = True

        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = CStr(Err.Number)
            Err_.ErrRutine = "ERP_DatabaseLayer.Accounting.AC_AutoDoc.TR_SafteD_1"
        End Try

        ' Returns False on any early exit or exception, with Err_ holding the reason where this
        ' routine set one.
        Return _Result
    End Function
#End Region

#End Region

#End Region
End Class
End Namespace
