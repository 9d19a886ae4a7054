Namespace Cylaza.Mediware.CAS.Domain

    Public Class PharmacyStoreBLL

        ''' <summary>
        ''' The same CURRANCY and COINNOTATION rows that OPBillBLL.GetCurrencyAsDt returns.
        ''' </summary>
        Public Function GetCurrency() As DataTable
            Return New OPBillBLL().GetCurrencyAsDt()
        End Function
    End Class

End Namespace
