Namespace Cylaza.Mediware.CAS.Domain

    Public Class PortalUserBLL

        ''' <summary>The user the patient portal prints as for one hospital.</summary>
        Public Function GetPortalSettings(ByVal hoCode As String) As DataTable
            Return DataAccess.Query("SELECT u.USC_NAME, ps.PSC_DEFPORTALUSCODE FROM PORTALSETTINGS ps " &
                                    "JOIN USERS u ON u.US_CODE = ps.PSC_DEFPORTALUSCODE WHERE ps.MH_CODE = @p0", hoCode)
        End Function
    End Class

End Namespace
