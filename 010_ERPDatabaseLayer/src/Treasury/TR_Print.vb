Imports WelmeviaLibrary
Imports ERP_Common

Namespace Treasury
''' <summary>
''' Builds data tables for printing. Each call opens its own connection and records errors in
''' PublicVariables.Err_ instead of showing a message.
''' </summary>
Public Class TR_Print

    ''' <summary>
    ''' Prefix for ErrRutine; its trailing dot joins it to the method name, giving
    ''' "ERP_DatabaseLayer.Treasury.TR_Print.TR_ChequePayH".
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Treasury.TR_Print."

    '============________________Public Function___________================================
    Public Function TR_ChequePayH(ByVal RowID_ As Long, ByVal Where_ As String) As DataTable
        ' Returns the cheque payment header whose RowID is RowID_ within the current company, with
        ' the codes and names of its person, coffer, bank account and status lookups joined in.
        ' DT_ is filled directly rather than through a DataSet.
        Dim DT_ As New DataTable
        Dim DA_ As New SqlClient.SqlDataAdapter
        Dim Cn_ As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Command_ As New SqlClient.SqlCommand
        Try

            Dim CmdText_Select As String = ""
            CmdText_Select &= "SELECT A.RowID" & vbNewLine
            CmdText_Select &= ",A.Tot" & vbNewLine
            ' Tot_Be_Horof starts as an empty Unicode string so that the column exists as text;
            ' the loop after the query fills it from Tot.
            CmdText_Select &= ",N'' AS Tot_Be_Horof" & vbNewLine
            CmdText_Select &= ",A.FDate1" & vbNewLine
            CmdText_Select &= ",A.FDate2" & vbNewLine
            CmdText_Select &= ",A.Babat" & vbNewLine
            CmdText_Select &= ",A.RowDesc" & vbNewLine

            CmdText_Select &= ",P.RowCode AS GN_Person_ID_C" & vbNewLine
            CmdText_Select &= ",P.RowName AS GN_Person_ID_N" & vbNewLine
            CmdText_Select &= ",C.RowName AS TR_Coffer_ID_N" & vbNewLine
            CmdText_Select &= ",CBP.Serial" & vbNewLine
            CmdText_Select &= ",BA.RowCode AS TR_BankAccount_ID_C" & vbNewLine
            CmdText_Select &= ",BA.RowName AS TR_BankAccount_ID_N" & vbNewLine
            CmdText_Select &= ",FCPA.StatusName " & vbNewLine
            CmdText_Select &= ",FCT.RowName AS TR_Fix_ChequeType_ID_N " & vbNewLine
            CmdText_Select &= ",FGT.RowName AS TR_GuarantyType_ID_N " & vbNewLine
            CmdText_Select &= ",FGTO.RowName AS TR_GuarantyTypeObverse_ID_N " & vbNewLine

            CmdText_Select &= ",U1.RowName AS InsertedBy_N" & vbNewLine
            CmdText_Select &= ",U2.RowName AS UpdatedBy_N" & vbNewLine
            CmdText_Select &= "FROM TR_ChequePayH A " & vbNewLine
            CmdText_Select &= "LEFT JOIN GN_Person P ON A.GN_Person_ID = P.RowID" & vbNewLine
            CmdText_Select &= "LEFT JOIN TR_Coffer C ON A.TR_Coffer_ID = C.RowID" & vbNewLine
            ' The bank account is reached through the cheque book page and then its cheque book.
            ' If any link is missing, the LEFT JOINs leave Serial or the account columns Null
            ' instead of dropping the row.
            CmdText_Select &= "LEFT JOIN TR_ChequeBookPage CBP ON A.TR_ChequeBookPage_ID = CBP.RowID" & vbNewLine
            CmdText_Select &= "LEFT JOIN TR_ChequeBook CB ON CBP.TR_ChequeBook_ID = CB.RowID" & vbNewLine
            CmdText_Select &= "LEFT JOIN TR_BankAccount BA ON CB.TR_BankAccount_ID = BA.RowID" & vbNewLine
            CmdText_Select &= "LEFT JOIN TR_Fix_ChequePayAction FCPA ON A.TR_Fix_ChequePayAction_ID = FCPA.RowID" & vbNewLine
            CmdText_Select &= "LEFT JOIN TR_Fix_ChequeType FCT ON A.TR_Fix_ChequeType_ID = FCT.RowID" & vbNewLine
            CmdText_Select &= "LEFT JOIN TR_GuarantyType FGT ON A.TR_GuarantyType_ID = FGT.RowID" & vbNewLine
            CmdText_Select &= "LEFT JOIN TR_GuarantyTypeObverse FGTO ON A.TR_GuarantyTypeObverse_ID = FGTO.RowID" & vbNewLine

            CmdText_Select &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbNewLine
            CmdText_Select &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbNewLine
            CmdText_Select &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            CmdText_Select &= "AND (A.RowID = @RowID)" & vbNewLine
            CmdText_Select &= "" & vbNewLine
            Dim CmdText_Main As String = ""
            CmdText_Main &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            CmdText_Main &= "SELECT * FROM " & vbNewLine
            ' Where_ is appended as SQL text after WHERE (1=1), so it is either empty or begins
            ' with AND, and it can use any name in the inner select list.
            CmdText_Main &= "(" & CmdText_Select & ")Q" & vbNewLine
            CmdText_Main &= "WHERE (1=1) " & vbNewLine
            CmdText_Main &= Where_ & vbNewLine
            CmdText_Main &= "" & vbNewLine

            Cn_.Open()
            Command_.Connection = Cn_
            Command_.CommandType = CommandType.Text
            Command_.CommandText = CmdText_Main

            With Command_
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@RowID", RowID_)
            End With

            DA_.SelectCommand = Command_
            DA_.Fill(DT_)


        Catch ex As SqlClient.SqlException
            ' On failure, the error details are stored for the caller and DT_ is returned as it
            ' stands; Finally still disposes the command and closes the connection before control
            ' leaves. ErrNumber joins Err.Number and the exception's ErrorCode with "/".
            With PublicVariables.Err_
                .ErrDesc = CStr(ex.Message)
                .ErrNumber = Err.Number & "/" & CStr(ex.ErrorCode)
                .ErrRutine = ClassFullName_ & "TR_ChequePayH"
            End With
            Return DT_

        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = CStr(Err.Description)
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_ & "TR_ChequePayH"
            End With
            Return DT_

        Finally
            Command_.Dispose()
            DA_.Dispose()
            If Cn_.State = ConnectionState.Open Then
                Cn_.Close()
            End If

        End Try
        ' This loop runs only when the query succeeded. Each Tot value is converted through
        ' GetNumericValue with a fallback of 0, and Fa_Money turns that value's text into the
        ' value stored in Tot_Be_Horof.
        For R As Integer = 0 To DT_.Rows.Count - 1
            Dim Tot_ As Decimal = WelmeviaValidation.Validating.GetNumericValue(DT_.Rows(R).Item("Tot"), 0)
            DT_.Rows(R).BeginEdit()
            DT_.Rows(R).Item("Tot_Be_Horof") = WelmeviaLibrary.Fa_Money.Fa_Money(Tot_.ToString)
            DT_.Rows(R).EndEdit()
        Next R
        ' AcceptChanges marks the rows as unchanged, so the filled text does not appear as a
        ' pending edit.
        DT_.AcceptChanges()
        ' The captions give each column its display header. Item throws when a column is missing,
        ' so renaming a column in the select list also requires changing its caption line here.
        With DT_.Columns
            .Item("RowID").Caption = "کد سیستمی"
            .Item("Tot").Caption = "مبلغ چک"
            .Item("Tot_Be_Horof").Caption = "مبلغ چک به حروف"
            .Item("FDate1").Caption = "تاریخ پرداخت"
            .Item("FDate2").Caption = "تاریخ سررسید"
            .Item("Babat").Caption = "بابت"
            .Item("GN_Person_ID_C").Caption = "کد شخص"
            .Item("GN_Person_ID_N").Caption = "نام شخص"
            .Item("TR_Coffer_ID_N").Caption = "صندوق"
            .Item("Serial").Caption = "شماره چک"
            .Item("TR_BankAccount_ID_C").Caption = "کد حساب"
            .Item("TR_BankAccount_ID_N").Caption = "نام حساب"
            .Item("StatusName").Caption = "وضعیت چک"
            .Item("TR_Fix_ChequeType_ID_N").Caption = "نوع چک"
            .Item("TR_GuarantyType_ID_N").Caption = "نوع تضمین"
            .Item("TR_GuarantyTypeObverse_ID_N").Caption = "نوع طرف تضمین"
            .Item("RowDesc").Caption = "توضیحات"
            .Item("InsertedBy_N").Caption = "کاربر ثبت کننده"
            .Item("UpdatedBy_N").Caption = "کاربر ویرایش کننده"
        End With
        Return DT_
    End Function


End Class
End Namespace
