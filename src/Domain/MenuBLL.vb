Namespace Cylaza.Mediware.CAS.Domain

    Public Class MenuBLL

        ''' <summary>The menu rights (CMENU_UNIQUEID) one user holds in one hospital, module and
        ''' menu type.</summary>
        Public Function GetUserMenuData(ByVal hoCode As String, ByVal userCode As String, ByVal userName As String, ByVal moduleName As String, ByVal menuType As String, ByVal reserved As String) As DataTable
            Return DataAccess.Query("SELECT CMENU_UNIQUEID FROM USERMENU WHERE MH_CODE = @p0 AND US_CODE = @p1 AND CMENU_MODULE = @p2 AND CMENU_TYPE = @p3",
                                    hoCode, userCode, moduleName, menuType)
        End Function
    End Class

End Namespace
