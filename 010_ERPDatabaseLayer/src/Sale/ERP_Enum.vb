Namespace Sale
    ''' <summary>
    ''' Kinds that SL_InvoiceD gives the component rows it writes for a set of goods. Such a row
    ''' carries no discount and no tax, so both are stored as an amount (SL_Fix_PercentOrPrice 2),
    ''' as PR_BeforeInvoiceD does for its component rows.
    ''' </summary>
    Public Class ERP_Enum
        Public Enum PriceKind
            JoziPrice = ERP_Common.Enums.SL_Fix_PercentOrPrice.مبلغی
        End Enum

        Public Enum TaxListKind
            ND = ERP_Common.Enums.SL_Fix_PercentOrPrice.مبلغی
        End Enum
    End Class
End Namespace
