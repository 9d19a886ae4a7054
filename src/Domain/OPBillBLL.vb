Namespace Cylaza.Mediware.CAS.Domain

    Public Class OPBillBLL

        Public Function GetCurrencyAsDt() As DataTable
            Return DataAccess.Query("SELECT CURRANCY, COINNOTATION FROM CURRENCY")
        End Function

        ''' <summary>"Y" when the hospital prints tax (its MHC_GST setting), "N" otherwise or when
        ''' the hospital is not set up.</summary>
        Public Function GetVatEnabledFlag(ByVal hoCode As String) As String
            Dim dt As DataTable = DataAccess.Query("SELECT MHC_GST FROM MULTIHOSPITAL WHERE MH_CODE = @p0", hoCode)
            Return If(dt.Rows.Count > 0, dt.Rows(0)("MHC_GST").ToString(), "N")
        End Function
    End Class

End Namespace
