Namespace Cylaza.Mediware.CAS.Domain

    ''' <summary>The layout of one item table of a template: its styles and its columns in order.
    ''' Name is the template placeholder the table replaces, e.g. "[item List]".</summary>
    Public Class PrintTable
        Public Property Name As String
        Public Property TableStyle As String = ""
        Public Property HeaderRowStyle As String = ""
        Public Property HeaderDefaultCellStyle As String = ""
        Public Property ItemRowStyle As String = ""
        Public Property ItemDefaultCellStyle As String = ""
        Public Property FooterRowStyle As String = ""
        Public Property FooterDefaultCellStyle As String = ""
        Public Property Fields As New List(Of PrintField)
    End Class

End Namespace
