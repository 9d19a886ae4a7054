Imports System.Text

Namespace Cylaza.Mediware.CAS.Core

    ''' <summary>
    ''' Filter conditions handed to the Retrieve methods. Each condition names a field, an
    ''' operator, a value and the conjunction that joins it to the next one. The business class
    ''' maps the field to its column and sends the value as a parameter.
    ''' </summary>
    Public Class Criteria
        Private ReadOnly _items As New List(Of String())
        Private ReadOnly _values As New List(Of Object)
        Private Shared ReadOnly Operators() As String = {"=", "<>", "<", ">", "<=", ">=", "LIKE"}

        Public Sub Add(ByVal field As String, ByVal [operator] As String, ByVal value As Object, ByVal conjunction As String)
            If Array.IndexOf(Operators, [operator].Trim().ToUpper()) < 0 Then Throw New ArgumentException("Unknown operator: " & [operator])
            _items.Add(New String() {field, [operator].Trim().ToUpper(), conjunction})
            _values.Add(value)
        End Sub

        Public Sub Clear()
            _items.Clear()
            _values.Clear()
        End Sub

        ''' <summary>
        ''' The WHERE clause for these conditions, or "" when there are none. Fields are looked up
        ''' in columns (an unknown field throws); values are added to args as @p0, @p1, ...
        ''' An empty conjunction joins with AND.
        ''' </summary>
        Friend Function ToWhere(ByVal columns As IDictionary(Of String, String), ByVal args As List(Of Object)) As String
            If _items.Count = 0 Then Return ""
            Dim sql As New StringBuilder(" WHERE ")
            For i As Integer = 0 To _items.Count - 1
                If i > 0 Then sql.Append(If(_items(i - 1)(2).Trim().ToUpper() = "OR", " OR ", " AND "))
                sql.Append(columns(_items(i)(0).ToUpper())).Append(" ").Append(_items(i)(1)).Append(" @p").Append(args.Count)
                args.Add(_values(i))
            Next
            Return sql.ToString()
        End Function
    End Class

End Namespace
