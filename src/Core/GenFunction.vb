Imports System.Configuration
Imports System.Globalization
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Web
Imports System.Xml.Linq
Imports Cylaza.Mediware.CAS.Domain

Namespace Cylaza.Mediware.CAS.Core

    ''' <summary>Shared helpers of the print jobs: log, hospital header, item-table layout, amount in
    ''' words, HMAC and dates.</summary>
    Public Class GenFunction

        ''' <summary>Appends a timestamped line, with the exception if there is one, to
        ''' log-yyyyMMdd.txt in the folder web.config's appSettings "LogFolder" names
        ''' (~/App_Data/Logs by default).</summary>
        Public Sub AddToLogFile(ByVal message As String, ByVal ex As Exception, Optional ByVal reserved As String = "", Optional ByVal reserved2 As String = "")
            Dim folder As String = HttpContext.Current.Server.MapPath(If(ConfigurationManager.AppSettings("LogFolder"), "~/App_Data/Logs"))
            Directory.CreateDirectory(folder)
            File.AppendAllText(Path.Combine(folder, "log-" & DateTime.Now.ToString("yyyyMMdd") & ".txt"),
                               DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & message & If(ex Is Nothing, "", " | " & ex.ToString()) & Environment.NewLine)
        End Sub

        ''' <summary>Fills [HospitalName], [HospitalAddress] and [HospitalPhone] from the hospital's row.</summary>
        Public Sub HospitalInformation(ByRef html As String, Optional ByVal reserved As String = "")
            Dim hospital As HospitalDto = New HospitalBLL().Retrieve(New Criteria())(0)
            html = html.Replace("[HospitalName]", hospital.HospitalName).Replace("[HospitalAddress]", hospital.Address).Replace("[HospitalPhone]", hospital.Phone)
        End Sub

        ''' <summary>
        ''' Reads the item-table layouts of a template. Each is an XML block inside an HTML comment:
        ''' &lt;!--&lt;PrintTable Name="[item List]" TableStyle="..." HeaderRowStyle="..."
        ''' HeaderDefaultCellStyle="..." ItemRowStyle="..." ItemDefaultCellStyle="..."
        ''' FooterRowStyle="..." FooterDefaultCellStyle="..."&gt; &lt;Field Id="Qty" Title="Qty"
        ''' Visible="true" HeaderStyle="..." ItemStyle="..." FooterStyle="..."/&gt; ...
        ''' &lt;/PrintTable&gt;--&gt;. Missing attributes are empty; Visible defaults to true and
        ''' Title to the Id. Fields keep their order.
        ''' </summary>
        Public Function GetPrintTable(ByVal html As String) As PrintTableList
            Dim list As New PrintTableList
            For Each block As Match In Regex.Matches(html, "<!--\s*(<PrintTable\b.*?</PrintTable>)\s*-->", RegexOptions.Singleline)
                Dim xml As XElement = XElement.Parse(block.Groups(1).Value)
                Dim table As New PrintTable With {.Name = Attr(xml, "Name"), .TableStyle = Attr(xml, "TableStyle"),
                    .HeaderRowStyle = Attr(xml, "HeaderRowStyle"), .HeaderDefaultCellStyle = Attr(xml, "HeaderDefaultCellStyle"),
                    .ItemRowStyle = Attr(xml, "ItemRowStyle"), .ItemDefaultCellStyle = Attr(xml, "ItemDefaultCellStyle"),
                    .FooterRowStyle = Attr(xml, "FooterRowStyle"), .FooterDefaultCellStyle = Attr(xml, "FooterDefaultCellStyle")}
                For Each f As XElement In xml.Elements("Field")
                    table.Fields.Add(New PrintField With {.Id = Attr(f, "Id"), .Title = If(f.Attribute("Title")?.Value, Attr(f, "Id")),
                        .Visible = Attr(f, "Visible").ToLower() <> "false", .HeaderStyle = Attr(f, "HeaderStyle"),
                        .ItemStyle = Attr(f, "ItemStyle"), .FooterStyle = Attr(f, "FooterStyle")})
                Next
                list.Add(table)
            Next
            Return list
        End Function

        Private Shared Function Attr(ByVal e As XElement, ByVal name As String) As String
            Return If(e.Attribute(name)?.Value, "")
        End Function

        ''' <summary>
        ''' The amount in words in Indian grouping (Crore, Lakh, Thousand, Hundred), rounded to
        ''' decimals places: the currency name first, then the whole part, then any fraction in
        ''' words followed by the coin notation and "Only". 1234.50 with 2 places reads "Rupees One
        ''' Thousand Two Hundred and Thirty Four and Fifty Paise Only".
        ''' </summary>
        Public Function NumberToWords(ByVal amount As Decimal, ByVal decimals As Integer, ByVal currency As String, ByVal coin As String) As String
            amount = Math.Round(amount, decimals, MidpointRounding.AwayFromZero)
            Dim whole As Long = Math.Floor(amount)
            Dim fraction As Long = (amount - whole) * CDec(10 ^ decimals)
            Dim words As String = currency & " " & If(whole = 0, "Zero", InWords(whole).Trim())
            If fraction > 0 Then words &= " and " & InWords(fraction).Trim() & " " & coin & " Only"
            Return words
        End Function

        Private Shared ReadOnly Ones() As String = {"", "One", "Two", "Three", "Four", "Five", "Six", "Seven", "Eight", "Nine", "Ten",
            "Eleven", "Twelve", "Thirteen", "Fourteen", "Fifteen", "Sixteen", "Seventeen", "Eighteen", "Nineteen"}
        Private Shared ReadOnly Tens() As String = {"", "", "Twenty", "Thirty", "Forty", "Fifty", "Sixty", "Seventy", "Eighty", "Ninety"}

        Private Shared Function InWords(ByVal n As Long) As String
            If n >= 10000000 Then Return InWords(n \ 10000000) & " Crore " & InWords(n Mod 10000000)
            If n >= 100000 Then Return InWords(n \ 100000) & " Lakh " & InWords(n Mod 100000)
            If n >= 1000 Then Return InWords(n \ 1000) & " Thousand " & InWords(n Mod 1000)
            If n >= 100 Then Return Ones(n \ 100) & " Hundred" & If(n Mod 100 > 0, " and " & InWords(n Mod 100), "")
            If n >= 20 Then Return (Tens(n \ 10) & " " & Ones(n Mod 10)).Trim()
            Return Ones(n)
        End Function

        ''' <summary>The HMAC-SHA256 of message as lowercase hex. With keyFromConfig the key is the
        ''' appSettings value named keyName, else keyName itself.</summary>
        Public Function GetHMACSHA256(ByVal message As String, ByVal keyName As String, ByVal keyFromConfig As Boolean) As String
            Dim key As String = If(keyFromConfig, ConfigurationManager.AppSettings(keyName), keyName)
            Using hmac As New HMACSHA256(Encoding.UTF8.GetBytes(key))
                Return BitConverter.ToString(hmac.ComputeHash(Encoding.UTF8.GetBytes(message))).Replace("-", "").ToLower()
            End Using
        End Function

        ''' <summary>Parses text in exactly the given format; False when it does not fit.</summary>
        Public Function ConvertToDate(ByVal text As String, ByRef value As DateTime, ByVal format As String) As Boolean
            Return DateTime.TryParseExact(text, format, CultureInfo.InvariantCulture, DateTimeStyles.None, value)
        End Function

        Public Function GetDateString(ByVal value As DateTime, ByVal format As String) As String
            Return value.ToString(format, CultureInfo.InvariantCulture)
        End Function
    End Class

End Namespace
