' Stand-in for the maker's separate PDF library, which is not to be had: it hands the HTML to
' Debian's wkhtmltopdf (reading stdin, writing stdout) and does nothing else.
Imports System.Diagnostics
Imports System.IO
Imports System.Web

Namespace Cylaza.Mediware.PdfGenerator

    Public Class PDFGenerator
        Private _errorString As String = ""

        Public Property SourceHtmlString As String = ""
        Public Property DebugMode As Boolean

        Public ReadOnly Property ErrorString() As String
            Get
                Return _errorString
            End Get
        End Property

        ''' <summary>Renders SourceHtmlString. With writeToResponse the PDF becomes the whole body of
        ''' the current response and "" is returned; otherwise the PDF is returned as Base64. On a
        ''' failure ErrorString is set, nothing is written and "" is returned.</summary>
        Public Function GeneratePdfDocument(ByVal writeToResponse As Boolean) As String
            Dim pdf As Byte()
            Try
                Dim info As New ProcessStartInfo("wkhtmltopdf", "-q - -") With {.UseShellExecute = False,
                    .RedirectStandardInput = True, .RedirectStandardOutput = True, .RedirectStandardError = True}
                Using p As Process = Process.Start(info), output As New MemoryStream()
                    Dim copy = p.StandardOutput.BaseStream.CopyToAsync(output)
                    Dim errors = p.StandardError.ReadToEndAsync()
                    Using input As New StreamWriter(p.StandardInput.BaseStream, New Text.UTF8Encoding(False))
                        input.Write(SourceHtmlString)
                    End Using
                    copy.Wait()
                    p.WaitForExit()
                    If p.ExitCode <> 0 OrElse output.Length = 0 Then
                        _errorString = "wkhtmltopdf exited with " & p.ExitCode & ": " & errors.Result
                        Return ""
                    End If
                    pdf = output.ToArray()
                End Using
            Catch ex As Exception
                _errorString = ex.Message
                Return ""
            End Try
            If Not writeToResponse Then Return Convert.ToBase64String(pdf)
            Dim response As HttpResponse = HttpContext.Current.Response
            response.BinaryWrite(pdf)
            response.Flush()
            response.SuppressContent = True
            Return ""
        End Function
    End Class

End Namespace
