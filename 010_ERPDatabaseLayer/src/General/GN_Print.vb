Imports ERP_Common

Namespace General
    Public Class GN_Print
        ''' <summary>
        ''' Prefix joined with the method name and stored in PublicVariables.Err_.ErrRutine, so a
        ''' logged error names both the class and the method that failed.
        ''' </summary>
        Private Const ClassFullName_ As String = "ERP_DatabaseLayer.General.GN_Print."

        ''' <summary>
        ''' Returns the person details for one GN_Person_GN_Fix_PersonType row of the current
        ''' company. Where_ is added as raw text after "WHERE (1=1)", so a non-empty filter must
        ''' start with a connector such as "AND", and an empty string adds no filter.
        ''' </summary>
        Public Function GN_Person_GN_Fix_PersonType(ByVal RowID_ As Long, ByVal Where_ As String) As DataTable
            Dim Ds_RepData As New DataSet()
            Dim Da_RepData As New SqlClient.SqlDataAdapter()
            Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim Cm_RepData As New SqlClient.SqlCommand
            Try
#Region "SqlTxt"
                Dim Sql_ As String = ""
                Sql_ &= "SELECT A.RowCode" & vbCrLf
                Sql_ &= ",P.RowName" & vbCrLf
                Sql_ &= ",P.HomeAddress" & vbCrLf
                Sql_ &= ",P.WorkAddress" & vbCrLf
                Sql_ &= ",P.HomePhoneNumber" & vbCrLf
                Sql_ &= ",P.WorkPhoneNumber" & vbCrLf
                Sql_ &= ",P.NationalNumber" & vbCrLf
                Sql_ &= ",P.WorkMobileNumber" & vbCrLf
                Sql_ &= ",P.HomeMobileNumber" & vbCrLf
                Sql_ &= ",P.HomePostalCode" & vbCrLf
                Sql_ &= ",P.NationalIdLegal" & vbCrLf
                Sql_ &= ",P.RegistrationNumber" & vbCrLf
                Sql_ &= ",P.EconomicNumber" & vbCrLf
                Sql_ &= ",P.FaxNumber" & vbCrLf
                Sql_ &= ",PV.RowName AS GN_Province_ID_N" & vbCrLf
                Sql_ &= ",C.RowName AS GN_City_ID_N" & vbCrLf
                Sql_ &= ",P.FatherName" & vbCrLf
                Sql_ &= ",P.FirstName" & vbCrLf
                Sql_ &= ",P.LastName" & vbCrLf
                Sql_ &= ",P.IdNumber" & vbCrLf
                Sql_ &= ",P.DateOfBirth" & vbCrLf
                Sql_ &= ",P.PlaceOfBirth" & vbCrLf
                Sql_ &= ",P.EmailAddress" & vbCrLf
                Sql_ &= ",P.WebSiteAddress" & vbCrLf
                Sql_ &= ",P.BlogAddress" & vbCrLf
                Sql_ &= ",P.InLatinName" & vbCrLf
                Sql_ &= ",P.IdSerial" & vbCrLf
                Sql_ &= ",P.IdSeri" & vbCrLf
                Sql_ &= ",P.INS_Number" & vbCrLf
                Sql_ &= ",P.INS_PlaceOfID_Desc" & vbCrLf
                Sql_ &= ",P.INS_PlaceOfID_Code" & vbCrLf
                Sql_ &= ",P.INS_Nationality" & vbCrLf
                Sql_ &= ",P.INS_Job_Desc" & vbCrLf
                Sql_ &= ",P.INS_Job_Code" & vbCrLf
                Sql_ &= ",P.RowDesc" & vbCrLf
                Sql_ &= ",ED.RowName AS GN_Education_ID_N" & vbCrLf
                Sql_ &= ",FMS.RowName AS GN_Fix_MaritalStatus_ID_N" & vbCrLf
                Sql_ &= ",FMIS.RowName AS GN_Fix_MilitaryStatus_ID_N" & vbCrLf
                Sql_ &= ",FS.RowName AS GN_Fix_Sex_ID_N" & vbCrLf
                ' LEFT JOINs keep the link row even when the person or a lookup is missing; those
                ' columns then come back as DBNull.
                Sql_ &= "FROM GN_Person_GN_Fix_PersonType A" & vbCrLf
                Sql_ &= "LEFT JOIN GN_Person P ON A.GN_Person_ID = P.RowID" & vbCrLf
                Sql_ &= "LEFT JOIN GN_City C ON P.GN_City_ID = C.RowID" & vbCrLf
                ' The province comes from the person's city, not from the person, so a person with
                ' no city gets no province name.
                Sql_ &= "LEFT JOIN GN_Province PV ON C.GN_Province_ID = PV.RowID" & vbCrLf
                Sql_ &= "LEFT JOIN GN_Education ED ON P.GN_Education_ID = ED.RowID" & vbCrLf
                Sql_ &= "LEFT JOIN GN_Fix_MaritalStatus FMS ON P.GN_Fix_MaritalStatus_ID = FMS.RowID" & vbCrLf
                Sql_ &= "LEFT JOIN GN_Fix_Sex FS ON P.GN_Fix_Sex_ID = FS.RowID" & vbCrLf
                Sql_ &= "LEFT JOIN GN_Fix_MilitaryStatus FMIS ON P.GN_Fix_MilitaryStatus_ID = FMIS.RowID" & vbCrLf
                ' Company scoping and the row ID both come from parameters, so together they match
                ' at most the one row with that RowID in the current company.
                Sql_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                Sql_ &= "AND (A.RowID = @RowID)" & vbCrLf
                Sql_ &= "" & vbCrLf
                Dim CmTxt_ As String = ""
                ' The isolation level is set for this connection's session before the SELECT, so
                ' the read does not wait on locks and may see uncommitted changes.
                CmTxt_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                CmTxt_ &= "SELECT * FROM " & vbCrLf
                ' The query is wrapped as derived table Q, so Where_ can filter on output aliases
                ' such as GN_City_ID_N, not just base columns.
                CmTxt_ &= "(" & Sql_ & ")Q" & vbCrLf
                CmTxt_ &= "WHERE (1=1) " & vbCrLf
                CmTxt_ &= Where_ & vbCrLf
                CmTxt_ &= "" & vbCrLf
#End Region

                Cn.Open()
                With Cm_RepData
                    .Connection = Cn
                    .CommandType = CommandType.Text
                    .CommandText = CmTxt_
                    ' AddWithValue takes the parameter type from the .NET value, here the current
                    ' company's RowID held in PublicVariables.
                    .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@RowID", RowID_)
                End With
                Da_RepData.SelectCommand = Cm_RepData
                ' The connection is already open, so Fill uses it and leaves it open for the
                ' Finally block to close. The SET statement returns no result set, so the SELECT's
                ' rows land in the first table.
                Da_RepData.Fill(Ds_RepData)

            Catch ex As SqlClient.SqlException
                ' ErrNumber joins the VB Err.Number and the provider ErrorCode with a slash, so
                ' both codes stay visible in one string.
                PublicVariables.Err_.ErrDesc = ex.Message
                PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "GN_Person_GN_Fix_PersonType"
                ' Throw re-raises the same exception after Err_ is filled in, so callers see the
                ' original error and can also read PublicVariables.Err_.
                Throw
            Catch ex As Exception
                ' Non-SQL failures are described through the VB Err object rather than through ex.
                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = Err.Number
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "GN_Person_GN_Fix_PersonType"
                Throw
            Finally
                Cm_RepData.Dispose()
                Da_RepData.Dispose()
                ' The state check covers a failed Cn.Open, which leaves nothing to close.
                If Cn.State = ConnectionState.Open Then Cn.Close()
            End Try
            ' Only reached when no exception was thrown. When no row matches, this is an empty
            ' table that still has all its columns.
            Return Ds_RepData.Tables(0)
        End Function

        ''' <summary>
        ''' Loads every column of the current company's GN_Company row, with the same raw Where_
        ''' rules as the method above.
        ''' </summary>
        Public Function GN_Company(ByVal Where_ As String) As DataTable
            Dim Ds_RepData As New DataSet()
            Dim Da_RepData As New SqlClient.SqlDataAdapter()
            Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim Cm_RepData As New SqlClient.SqlCommand
            Try
#Region "SqlTxt"
                Dim Sql_ As String = ""
                Sql_ &= "SELECT A.*" & vbCrLf
                Sql_ &= "FROM GN_Company A" & vbCrLf
                Sql_ &= "WHERE (A.RowID = @RowID)" & vbCrLf
                Sql_ &= "" & vbCrLf
                Dim CmTxt_ As String = ""
                CmTxt_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                CmTxt_ &= "SELECT * FROM " & vbCrLf
                CmTxt_ &= "(" & Sql_ & ")Q" & vbCrLf
                CmTxt_ &= "WHERE (1=1) " & vbCrLf
                CmTxt_ &= Where_ & vbCrLf
                CmTxt_ &= "" & vbCrLf
#End Region

                Cn.Open()
                With Cm_RepData
                    .Connection = Cn
                    .CommandType = CommandType.Text
                    .CommandText = CmTxt_
                    ' @RowID is always the current company's ID rather than a caller value, so at
                    ' most that one row can come back before Where_ is applied.
                    .Parameters.AddWithValue("@RowID", PublicVariables.CurrentCompanyInfo_.RowID)
                End With
                Da_RepData.SelectCommand = Cm_RepData
                Da_RepData.Fill(Ds_RepData)

            Catch ex As SqlClient.SqlException
                PublicVariables.Err_.ErrDesc = ex.Message
                PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "GN_Company"
                Throw
            Catch ex As Exception
                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = Err.Number
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "GN_Company"
                Throw
            Finally
                Cm_RepData.Dispose()
                Da_RepData.Dispose()
                If Cn.State = ConnectionState.Open Then Cn.Close()
            End Try
            ' Like the method above, this returns the first table from Fill, which is empty but
            ' has its columns when nothing matches.
            Return Ds_RepData.Tables(0)
        End Function
    End Class
End Namespace
