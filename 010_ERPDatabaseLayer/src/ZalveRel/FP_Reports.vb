Imports System.Data.SqlClient
Imports ERP_Common
Imports ERP_Common.PublicVariables
Namespace ZalveRel
    ''' <summary>
    ''' Produces report tables for people of the Personnel type in the current company.
    ''' </summary>
    Public Class FP_Reports

#Region " Variables Constants "
        Const ClassFullName_ As String = "ERP_DatabaseLayer.ZalveRel.FP_Reports."
#End Region

#Region " Functions "
        ''' <summary>
        ''' Sorting and filtering text comes in as raw SQL, not as parameters. Unlike the AT_Print
        ''' functions, errors are rethrown after being logged to Err_, so callers receive the
        ''' exception.
        ''' </summary>
        Public Function Select_Personnel(ByVal IsActive_ As Enums.IsActive _
                                         , ByVal IsFilterTopN_ As Boolean _
                                         , ByVal TopN_ As Integer _
                                         , ByVal Where_ As String _
                                         , ByVal SortFileds_ As String) As DataTable

            Dim Ds_ As New DataSet
            Dim Da_ As New SqlDataAdapter
            Dim Cn_ As New SqlConnection(CnString)
            Dim Cm_ As New SqlCommand
            Try

                ' Converts the IsActive_ enum into an extra condition on the link row. All, or any
                ' value not listed, adds nothing, so both active and inactive people are returned.
                Dim str_IsActive = ""
                Select Case IsActive_
                    Case Enums.IsActive.All
                        str_IsActive = ""
                    Case Enums.IsActive.Active
                        str_IsActive = "and (A.IsActive=1)"
                    Case Enums.IsActive.DeActive
                        str_IsActive = "and (A.IsActive=0)"
                End Select

                Dim Qs_ = ""
                Qs_ &= "SELECT A.RowID" & vbCrLf
                Qs_ &= ",A.IsActive" & vbCrLf
                Qs_ &= ",A.RowCode" & vbCrLf
                Qs_ &= ",P.INS_Number" & vbCrLf
                Qs_ &= ",P.FirstName" & vbCrLf
                Qs_ &= ",P.LastName" & vbCrLf
                Qs_ &= ",P.FatherName" & vbCrLf
                Qs_ &= ",P.IdNumber" & vbCrLf
                Qs_ &= ",P.PlaceOfBirth" & vbCrLf
                Qs_ &= ",FS.RowName AS GN_Fix_Sex_ID_N" & vbCrLf
                Qs_ &= ",P.INS_Nationality" & vbCrLf
                Qs_ &= ",P.StartOfWork_FDate" & vbCrLf
                Qs_ &= ",P.LeaveWork_FDate" & vbCrLf


                ' A is the person-type link row, and the RowID, IsActive and RowCode columns come
                ' from it. The personal data is joined in from GN_Person, and the sex name comes
                ' from GN_Fix_Sex.
                Qs_ &= "FROM GN_Person_GN_Fix_PersonType A" & vbCrLf
                Qs_ &= "LEFT JOIN GN_Person P ON A.GN_Person_ID = P.RowID" & vbCrLf
                Qs_ &= "LEFT JOIN GN_Fix_Sex FS ON P.GN_Fix_Sex_ID = FS.RowID" & vbCrLf
                Qs_ &= "WHERE (1=1)" & vbCrLf
                Qs_ &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                Qs_ &= "AND (A.GN_Fix_PersonType_ID = @GN_Fix_PersonType_ID)" & vbCrLf

                ' str_IsActive already starts with "and", so it can be appended directly after the
                ' fixed conditions. For the All case it adds only an empty line.
                Qs_ &= "" & str_IsActive & vbCrLf


                Dim Str_Qs_ = ""
                Str_Qs_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                Str_Qs_ &= "SELECT  " & vbCrLf
                ' With IsFilterTopN_ True and TopN_ = 50, the outer statement begins "SELECT
                ' TOP(50) * FROM". When IsFilterTopN_ is False, TopN_ is ignored.
                If IsFilterTopN_ Then
                    Str_Qs_ &= "TOP(" & TopN_.ToString & ")" & vbCrLf
                End If
                Str_Qs_ &= " * FROM " & vbCrLf
                Str_Qs_ &= "(" & Qs_ & ")Q" & vbCrLf
                Str_Qs_ &= "WHERE (1=1) " & vbCrLf
                Str_Qs_ &= "" & Where_ & vbCrLf
                ' SortFileds_ must name columns of Q, for example "LastName, FirstName". When it
                ' is blank, the newest link RowID comes first. TOP is applied after this ordering,
                ' so TOP(50) with the default order returns the 50 highest RowIDs.
                If SortFileds_.Trim.Length > 0 Then
                    Str_Qs_ &= "ORDER BY " & SortFileds_ & vbCrLf
                Else
                    Str_Qs_ &= "ORDER BY RowID DESC" & vbCrLf
                End If
                Str_Qs_ &= "" & vbCrLf

                Cn_.Open()
                With Cm_
                    .Connection = Cn_
                    .CommandType = CommandType.Text
                    .CommandText = Str_Qs_
                    .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                    ' The PersonType filter is fixed to the Personnel enum value, so callers
                    ' cannot use this method for other person types.
                    .Parameters.AddWithValue("@GN_Fix_PersonType_ID", Enums.GN_Fix_PersonType.Personnel)
                End With
                Da_.SelectCommand = Cm_
                Da_.Fill(Ds_)

            Catch sql_err As SqlException
                With Err_
                    .ErrDesc = sql_err.Message
                    .ErrNumber = Err.Number & "/" & sql_err.ErrorCode
                    .ErrRutine = ClassFullName_ & "Select_Personnel"
                End With
                Throw
            Catch ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Select_Personnel"
                End With
                Throw
            Finally
                Cm_.Dispose()
                Da_.Dispose()
                If Cn_.State = ConnectionState.Open Then
                    Cn_.Close()
                End If
            End Try

            ' The SET statement returns no result set, so the only table filled is the SELECT
            ' result at index 0. Unlike AT_Print, no captions are set on it.
            Return Ds_.Tables(0)
        End Function

#End Region

    End Class
End Namespace
