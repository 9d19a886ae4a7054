Imports Cylaza.Mediware.CAS.Core

Namespace Cylaza.Mediware.CAS.Domain

    Public Class HospitalBLL
        ''' <summary>
        ''' No field is mapped, so any condition added to the Criteria throws; only an empty
        ''' Criteria works, and it returns every HOSPITAL row.
        ''' </summary>
        Private Shared ReadOnly Columns As New Dictionary(Of String, String)

        Public Function Retrieve(ByVal criteria As Criteria) As List(Of HospitalDto)
            Dim args As New List(Of Object)
            Dim dt As DataTable = DataAccess.Query("SELECT HOC_NAME, HOC_ADDRESS, HOC_PHONE, HON_DECIMAL FROM HOSPITAL" & criteria.ToWhere(Columns, args), args.ToArray())
            Dim list As New List(Of HospitalDto)
            ' Appending "" turns null text columns into ""; GenFunction.HospitalInformation reads
            ' only the first row.
            For Each row As DataRow In dt.Rows
                list.Add(New HospitalDto With {.HospitalName = row("HOC_NAME") & "", .Address = row("HOC_ADDRESS") & "",
                                               .Phone = row("HOC_PHONE") & "", .HospitalDecimal = CInt(row("HON_DECIMAL"))})
            Next
            Return list
        End Function
    End Class

End Namespace
