Namespace Cylaza.Mediware.CAS.Domain

    ''' <summary>The hospital's own row: the name, address and phone printed in every header, and
    ''' the number of decimal places amounts print with.</summary>
    Public Class HospitalDto
        Public Property HospitalName As String
        Public Property Address As String
        Public Property Phone As String
        Public Property HospitalDecimal As Integer
    End Class

End Namespace
