Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite
Imports Xunit

''' <summary>
''' Runs the real host through start.sh on a port of its own, over a site folder that links to
''' src/ but has its own App_Data/cas.db made from schema.sql and tests/fixture.sql. Stops what
''' it started.
''' </summary>
Public Class Site
    Implements IDisposable

    ''' <summary>
    ''' The repository root, four folders above the test binaries.
    ''' </summary>
    Public ReadOnly Root As String
    Private ReadOnly _folder As String
    Private ReadOnly _server As Process
    Private ReadOnly _base As String

    Public Sub New()
        Root = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", ".."))
        ' A fresh temp folder for each fixture instance, so each one gets its own database.
        _folder = Path.Combine(Path.GetTempPath(), "printbill-test-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(_folder, "App_Data"))
        ' Both "Html" and "html" are linked, so either spelling resolves on a case-sensitive file
        ' system.
        For Each name As String In {"bin", "Billing", "Html", "html", "web.config", "PrecompiledApp.config"}
            Run("ln", "-s", Path.Combine(Root, "src", name), Path.Combine(_folder, name))
        Next
        Dim db As String = Path.Combine(_folder, "App_Data", "cas.db")
        ' The fixture loads only if the schema load succeeded, because of the &&.
        Run("sh", "-c", "sqlite3 '" & db & "' < '" & Root & "/src/App_Data/schema.sql' && sqlite3 '" & db & "' < '" & Root & "/tests/fixture.sql'")
        ' Binding port 0 lets the OS pick a free port. The probe is closed before the server
        ' binds, so the port is only likely to be free, not reserved.
        Dim probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port As Integer = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        _base = "http://127.0.0.1:" & port & "/"
        Dim info As New ProcessStartInfo("bash", Path.Combine(Root, "start.sh")) With {.UseShellExecute = False}
        info.EnvironmentVariables("SITE") = _folder
        info.EnvironmentVariables("PORT") = port.ToString()
        _server = Process.Start(info)
        Dim started As DateTime = DateTime.Now
        ' Polls the sign-in page every 500 ms. Refused connections surface through .Result as
        ' AggregateException and are swallowed; after 90 s it gives up.
        Do
            Try
                If NewClient().GetAsync(_base & "SignIn.axd").Result.IsSuccessStatusCode Then Exit Do
            Catch ex As AggregateException
            End Try
            If DateTime.Now - started > TimeSpan.FromSeconds(90) Then Throw New TimeoutException("the site did not start")
            Threading.Thread.Sleep(500)
        Loop
    End Sub

    Public Shared Sub Run(ByVal file As String, ParamArray args() As String)
        ' Each argument is wrapped in double quotes, and the call blocks until the process exits.
        Dim info As New ProcessStartInfo(file, String.Join(" ", args.Select(Function(a) """" & a & """"))) With {.UseShellExecute = False}
        Process.Start(info).WaitForExit()
    End Sub

    Public Function NewClient() As HttpClient
        ' Each client has its own cookie container and so holds its own server session.
        Return New HttpClient(New HttpClientHandler With {.CookieContainer = New CookieContainer()}) With {.Timeout = TimeSpan.FromSeconds(60)}
    End Function

    ''' <summary>A client whose session the sign-in stand-in has filled for user U1 at counter CN1 (or others).</summary>
    Public Function SignedIn(Optional ByVal userCode As String = "U1", Optional ByVal counterCode As String = "CN1") As HttpClient
        Dim client As HttpClient = NewClient()
        ' EnsureSuccessStatusCode throws if sign-in fails, so no test runs with an empty session.
        client.GetAsync(_base & "SignIn.axd?HoCode=HO1&UserCode=" & userCode & "&UserName=Anita%20Admin&OutletCode=OU1&CounterCode=" & counterCode).Result.EnsureSuccessStatusCode()
        Return client
    End Function

    Public Function Page(ByVal client As HttpClient, ByVal query As String) As HttpResponseMessage
        Return client.GetAsync(_base & "Billing/PrintBill.aspx?" & query).Result
    End Function

    ''' <summary>The text of a PDF response through pdftotext; fails when the body is no PDF.</summary>
    Public Shared Function PdfText(ByVal response As HttpResponseMessage) As String
        Dim bytes As Byte() = response.Content.ReadAsByteArrayAsync().Result
        ' Math.Min keeps a body shorter than 4 bytes from throwing; it fails the assert instead.
        Assert.Equal("%PDF", Text.Encoding.ASCII.GetString(bytes, 0, Math.Min(4, bytes.Length)))
        ' The "-" arguments make pdftotext read stdin and write stdout. Input is closed before the
        ' read so the tool sees end of input, and the padding that -layout adds is collapsed to
        ' single spaces.
        Dim info As New ProcessStartInfo("pdftotext", "-layout - -") With {.UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True}
        Using p As Process = Process.Start(info)
            p.StandardInput.BaseStream.Write(bytes, 0, bytes.Length)
            p.StandardInput.Close()
            Return Regex.Replace(p.StandardOutput.ReadToEnd(), "[ \t]+", " ")
        End Using
    End Function

    ''' <summary>What the page shows in PrintAreaDiv, tags stripped.</summary>
    Public Shared Function PrintArea(ByVal response As HttpResponseMessage) As String
        Dim html As String = response.Content.ReadAsStringAsync().Result
        ' Takes everything from the PrintAreaDiv tag up to the divconfirmation div, across lines.
        ' With no match, the result is "".
        Dim area As String = Regex.Match(html, "id=""PrintAreaDiv""[^>]*>(.*?)<div id=""divconfirmation""", RegexOptions.Singleline).Groups(1).Value
        ' Tags become spaces before decoding so neighbouring cells do not run together.
        Return Regex.Replace(WebUtility.HtmlDecode(Regex.Replace(area, "<[^>]+>", " ")), "\s+", " ")
    End Function

    Public Function Scalar(ByVal sql As String) As Object
        ' A new connection for each call. The value returned is the first column of the first row.
        Using con As New SqliteConnection("Data Source=" & Path.Combine(_folder, "App_Data", "cas.db"))
            con.Open()
            Return New SqliteCommand(sql, con).ExecuteScalar()
        End Using
    End Function

    Public Function PrintCount(ByVal slno As Integer) As Long
        Return CLng(Scalar("SELECT BMN_PRINTCOUNT FROM BILLMASTER WHERE BM_SLNO = " & slno))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Sends TERM to the start.sh process and waits up to 20 s. rm -rf removes the links but
        ' not the src folders they point to.
        Run("kill", "-TERM", _server.Id.ToString())
        _server.WaitForExit(20000)
        Run("rm", "-rf", _folder)
    End Sub
End Class

''' <summary>
''' xUnit creates one Site for the "site" collection, shares it across that collection's classes,
''' and disposes it after they finish.
''' </summary>
<CollectionDefinition("site")>
Public Class SiteCollection
    Implements ICollectionFixture(Of Site)
End Class
