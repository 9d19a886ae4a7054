Namespace Cylaza.Mediware.CAS.Domain

    ''' <summary>The item-table layouts read from one template.</summary>
    Public Class PrintTableList
        Inherits List(Of PrintTable)

        ''' <summary>The layout for the placeholder name, or Nothing when the template has none.</summary>
        Public Function GetPrintTable(ByVal name As String) As PrintTable
            Return Find(Function(t) t.Name = name)
        End Function
    End Class

End Namespace
