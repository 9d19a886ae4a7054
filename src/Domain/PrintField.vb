Namespace Cylaza.Mediware.CAS.Domain

    ''' <summary>One column of a printed item table: its id (which value it shows), title,
    ''' visibility and the styles of its header, item and footer cells.</summary>
    Public Class PrintField
        Public Property Id As String
        Public Property Title As String
        Public Property Visible As Boolean = True
        Public Property HeaderStyle As String = ""
        Public Property ItemStyle As String = ""
        Public Property FooterStyle As String = ""
    End Class

End Namespace
