Imports System.Configuration
Imports Mono.Data.Sqlite

Namespace Cylaza.Mediware.CAS.Domain

    ''' <summary>
    ''' Runs SQL against the database named by web.config's "CAS" connection string. Values are
    ''' always sent as parameters @p0, @p1, ... in the order given.
    ''' </summary>
    Friend NotInheritable Class DataAccess

        ''' <summary>
        ''' Each call opens a new connection; the caller's Using block disposes it.
        ''' </summary>
        Private Shared Function Open() As SqliteConnection
            Dim con As New SqliteConnection(ConfigurationManager.ConnectionStrings("CAS").ConnectionString)
            con.Open()
            Return con
        End Function

        Private Shared Function Command(ByVal con As SqliteConnection, ByVal sql As String, ByVal args() As Object) As SqliteCommand
            Dim cmd As New SqliteCommand(sql, con)
            For i As Integer = 0 To args.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, If(args(i), DBNull.Value))
            Next
            Return cmd
        End Function

        Public Shared Function Query(ByVal sql As String, ByVal ParamArray args() As Object) As DataTable
            Dim dt As New DataTable
            ' Fill runs inside the Using block, and the connection and adapter are disposed after
            ' it; the filled DataTable stays usable.
            Using con As SqliteConnection = Open(), da As New SqliteDataAdapter(Command(con, sql, args))
                da.Fill(dt)
            End Using
            Return dt
        End Function

        Public Shared Function Execute(ByVal sql As String, ByVal ParamArray args() As Object) As Integer
            Using con As SqliteConnection = Open()
                ' Returns the number of rows affected, e.g. 0 when an UPDATE matched nothing.
                Return Command(con, sql, args).ExecuteNonQuery()
            End Using
        End Function
    End Class

End Namespace
