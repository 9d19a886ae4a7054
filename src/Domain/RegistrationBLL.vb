Namespace Cylaza.Mediware.CAS.Domain

    Public Class RegistrationBLL

        ''' <summary>
        ''' Returns the PAN number of the patient whose PT_NO equals ptNo, or an empty string when
        ''' no row matches.
        ''' </summary>
        Public Function GetPANCardDetails(ByVal ptNo As String) As String
            Dim dt As DataTable = DataAccess.Query("SELECT PTC_PANNO FROM PATIENT WHERE PT_NO = @p0", ptNo)
            ' Appending "" turns a database null into an empty string, so a patient without a PAN
            ' also gives "".
            Return If(dt.Rows.Count > 0, dt.Rows(0)("PTC_PANNO") & "", "")
        End Function
    End Class

End Namespace
