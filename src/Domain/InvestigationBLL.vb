Namespace Cylaza.Mediware.CAS.Domain

    ''' <summary>Created by the investigation-orders print, which calls nothing on it.</summary>
    Public Class InvestigationBLL
    End Class

End Namespace
