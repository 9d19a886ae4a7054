Namespace ASP

    ''' <summary>The site's application class, named as ASP.NET names the one compiled from
    ''' global.asax; bin/App.global.compiled registers it.</summary>
    Public Class global_asax
        Inherits System.Web.HttpApplication
    End Class

End Namespace
