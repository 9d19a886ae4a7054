Imports Cylaza.Mediware.CAS.Core

Namespace Cylaza.Mediware.CAS.Domain

    Public Class DoctorBLL
        ''' <summary>
        ''' Criteria upper-cases field names, so "DoCode" maps to d.DO_CODE; any other field throws
        ''' in ToWhere.
        ''' </summary>
        Private Shared ReadOnly Columns As New Dictionary(Of String, String) From {{"DOCODE", "d.DO_CODE"}}

        Public Function Retrieve(ByVal criteria As Criteria) As List(Of DoctorDto)
            Dim args As New List(Of Object)
            ' ToWhere runs while the SQL string is built, before args.ToArray() is evaluated, so
            ' the parameters it adds are passed.
            Dim dt As DataTable = DataAccess.Query("SELECT d.DO_CODE, d.DOC_NAME, d.DOC_QUAL, d.DOC_SPECIALITY, dp.DPC_DESC FROM DOCTOR d " &
                                                   "LEFT JOIN DEPARTMENT dp ON dp.DP_CODE = d.DP_CODE" & criteria.ToWhere(Columns, args), args.ToArray())
            Dim list As New List(Of DoctorDto)
            For Each row As DataRow In dt.Rows
                ' Appending "" turns a null department from the LEFT JOIN into an empty string.
                list.Add(New DoctorDto With {.DoCode = row("DO_CODE"), .DocName = row("DOC_NAME"), .DocQualification = row("DOC_QUAL"),
                                             .Speciality = row("DOC_SPECIALITY"), .DepartmentName = row("DPC_DESC") & ""})
            Next
            Return list
        End Function
    End Class

End Namespace
