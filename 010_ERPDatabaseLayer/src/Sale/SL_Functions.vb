Imports System.Data
Imports System.Data.SqlClient
Imports ERP_Common

Namespace Sale
''' <summary>
''' Sale lookups. Each lookup opens its own connection from PublicVariables.CnString and records
''' failures in PublicVariables.Err_ instead of throwing.
''' </summary>
Public Class SL_Functions

    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Sale.SL_Functions."

#Region "Constructor"
    Sub New()
    End Sub
#End Region

    ''' <summary>
    ''' Gives the unit price from the newest non-void price list dated on or before FDate_Sale_. The
    ''' matching row must fit the sale center, good, technical number and measure unit, and its
    ''' quantity band must contain Quantity_Sale_. The result is 0 both when nothing matches and on
    ''' failure.
    ''' </summary>
    Public Function Get_SalePrice(ByVal FDate_Sale_ As String, _
                                  ByVal SL_SaleCenter_ID_ As Int64, _
                                  ByVal CM_Good_ID_ As Int64, _
                                  ByVal CM_GoodTechnicalNoH_ID_ As Int64, _
                                  ByVal CM_MeasureUnit_ID_ As Int64, _
                                  ByVal Quantity_Sale_ As Decimal _
                                  ) As Decimal
        '--------------------------------------------------------
        Dim re As Decimal = 0
        '-----------------
        Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Cmd As New SqlClient.SqlCommand
        '--------------------------------------------------------
        Try
            Dim sql_inner As String = ""
            sql_inner &= "SELECT TOP(1)" & vbCrLf
            sql_inner &= "A.UnitPrice" & vbCrLf
            sql_inner &= "FROM SL_PriceListD A" & vbCrLf
            sql_inner &= "INNER JOIN SL_PriceListH PLH ON A.SL_PriceListH_ID = PLH.RowID" & vbCrLf
            sql_inner &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            sql_inner &= "AND (PLH.IsVoid = 0)" & vbCrLf
            ' FDate is compared as text, so both sides must share a format whose string order
            ' follows date order.
            sql_inner &= "AND (PLH.FDate <= @FDate_Sale)" & vbCrLf
            ' A list with no sale center applies to every center. Between such a list and a
            ' center-specific one, only FDate decides.
            sql_inner &= "AND ((PLH.SL_SaleCenter_ID = @SL_SaleCenter_ID) OR (PLH.SL_SaleCenter_ID IS NULL))" & vbCrLf
            sql_inner &= "AND (A.CM_Good_ID = @CM_Good_ID)" & vbCrLf
            ' -1 selects rows that have no technical number. The parameter is still added below,
            ' but the query then does not use it.
            If CM_GoodTechnicalNoH_ID_ = -1 Then
                sql_inner &= "AND (A.CM_GoodTechnicalNoH_ID IS NULL)" & vbCrLf
            Else
                sql_inner &= "AND (A.CM_GoodTechnicalNoH_ID = @CM_GoodTechnicalNoH_ID)" & vbCrLf
            End If
            sql_inner &= "AND (A.CM_MeasureUnit_ID = @CM_MeasureUnit_ID)" & vbCrLf
            ' BETWEEN includes both ends. With bands 1–10 and 10–50, a quantity of 10 matches
            ' both, and TOP(1) with the date order keeps one. Rows sharing the newest FDate come
            ' back in no fixed order.
            sql_inner &= "AND (@Quantity_Sale BETWEEN A.QuantityFrom AND A.QuantityTo)" & vbCrLf
            sql_inner &= "ORDER BY PLH.FDate DESC" & vbCrLf
            sql_inner &= "" & vbCrLf
            sql_inner &= "" & vbCrLf
            '-------------------
            Dim Sql As String = ""
            Sql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Sql &= sql_inner & vbCrLf
            Sql &= "" & vbCrLf
            '-------------------------
            Cn.Open()
            Cmd.Connection = Cn
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = Sql
            Cmd.CommandTimeout = 2000
            With Cmd
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@FDate_Sale", FDate_Sale_)
                .Parameters.AddWithValue("@SL_SaleCenter_ID", SL_SaleCenter_ID_)
                .Parameters.AddWithValue("@CM_Good_ID", CM_Good_ID_)
                .Parameters.AddWithValue("@CM_GoodTechnicalNoH_ID", CM_GoodTechnicalNoH_ID_)
                .Parameters.AddWithValue("@CM_MeasureUnit_ID", CM_MeasureUnit_ID_)
                .Parameters.AddWithValue("@Quantity_Sale", Quantity_Sale_)
            End With
            '---------------------
            re = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(Cmd.ExecuteScalar(), 0)
            '----------------------------
        Catch ex As SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode()
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_SalePrice"
            '----------------------------
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_SalePrice"
        Finally
            Cmd.Dispose()
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try
        '-----------------------------------------
        Return re
    End Function
End Class
End Namespace
