Imports Cylaza.Mediware.CAS.Core

Namespace Cylaza.Mediware.CAS.Domain

    ''' <summary>Per-hospital tax settings: MHC_GST ("Y" or "N") and the hospital's registration number.</summary>
    Public Class MultiHospitalBLL
        Private Shared ReadOnly Columns As New Dictionary(Of String, String) From {{"MH_CODE", "MH_CODE"}}

        Public Function RetrieveAsDt(ByVal criteria As Criteria) As DataTable
            Dim args As New List(Of Object)
            Return DataAccess.Query("SELECT MH_CODE, MHC_GST, MHC_GSTIN FROM MULTIHOSPITAL" & criteria.ToWhere(Columns, args), args.ToArray())
        End Function
    End Class

End Namespace
