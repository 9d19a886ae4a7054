Imports System.IO
Imports System.Net.Http
Imports System.Security.Cryptography
Imports System.Text
Imports System.Xml.Linq
Imports Xunit

''' <summary>One test per job of the print page, through the running site on the fixture.</summary>
<Collection("site")>
Public Class JobTests
    ''' <summary>
    ''' Holds the one Site the collection fixture shares, so every test talks to the same running
    ''' site, and print counts left by one test are still there for the next.
    ''' </summary>
    Private ReadOnly _site As Site

    ''' <summary>
    ''' xUnit hands the collection's Site fixture to this constructor for each test instance; it is
    ''' only stored.
    ''' </summary>
    Public Sub New(ByVal site As Site)
        _site = site
    End Sub

    Private Shared Sub NoPlaceholderLeft(ByVal text As String)
        ' Matches any bracketed run of letters and spaces, such as "[Total]" or "[item List]", so
        ' a template token left unreplaced fails the test; a token holding digits or other signs
        ' would slip past.
        Assert.DoesNotMatch("\[[A-Za-z ]+\]", text)
    End Sub

    <Fact>
    Public Sub PrintBillSendsTheFilledBillAndCountsThePrint()
        ' The count is read before the request and compared after it, because other tests raise
        ' counts too and xUnit fixes no order among them.
        Dim before As Long = _site.PrintCount(1)
        Dim text As String = Site.PdfText(_site.Page(_site.SignedIn(), "ReqType=BL_PrintBill&Bill_SLNO=1"))
        Assert.Contains("CASH BILL", text)
        Assert.Contains("City Care Hospital", text)
        Assert.Contains("Mr. John Mathew", text)
        Assert.Contains("Health Checkup Package", text)
        ' The line's figures follow from quantity 3.00 at 200.00: 600.00, then 5% GST of 30.00,
        ' giving 630.00.
        Assert.Contains("1 Consultation 3.00 200.00 600.00 GST 5% 30.00 630.00 15.00 15.00", text)
        Assert.Contains("Total 1900.00 30.00 1930.00 15.00 15.00", text)
        ' 1900.00 plus 30.00 tax gives 1,930.00, printed with digit grouping.
        Assert.Contains("Payable Amount 1,930.00", text)
        Assert.Contains("Rupees One Thousand Nine Hundred and Thirty", text)
        NoPlaceholderLeft(text)
        Assert.Equal(before + 1, _site.PrintCount(1))
    End Sub

    <Fact>
    Public Sub ReprintShowsTheBillNetOfRefunds()
        Dim text As String = Site.PdfText(_site.Page(_site.SignedIn(), "ReqType=BL_PrintBill&ReprintNew=Y&Bill_SLNO=1"))
        Assert.Contains("1 Consultation 1.00 200.00 200.00 GST 5% 10.00 210.00", text)
        ' Quantity drops from 3 to 1 because 2 were refunded, so the amount is 1,930.00 less the
        ' 420.00 refund in the next test, 1,510.00.
        Assert.Contains("Payable Amount 1,510.00", text)
    End Sub

    <Fact>
    Public Sub RefundReceiptListsTheRefundedLine()
        Dim text As String = Site.PdfText(_site.Page(_site.SignedIn(), "ReqType=OP_PrintRefundDetl&bmcslno=1&rfcslno=1"))
        Assert.Contains("CASH REFUND", text)
        Assert.Contains("Refund No: RF/0001", text)
        Assert.Contains("1 Consultation 2.00 200.00 400.00 0.00 400.00 GST 5% 20.00 420.00", text)
        Assert.Contains("Refund in words: Rupees Four Hundred and Twenty", text)
        NoPlaceholderLeft(text)
        ' The same refund is fetched with an unknown counter code in the session; the outlet and
        ' counter names are still expected to appear.
        Dim atUnknownCounter As String = Site.PdfText(_site.Page(_site.SignedIn(counterCode:="CN9"), "ReqType=OP_PrintRefundDetl&bmcslno=1&rfcslno=1"))
        Assert.Contains("Outlet: Main Pharmacy Counter: Counter One", atUnknownCounter)
    End Sub

    <Fact>
    Public Sub PettyCashVoucherShowsItsItemsAndTotal()
        ' The voucher is read from the page's print area, as PrintPettyCash writes it into
        ' PrintAreaDiv.
        Dim area As String = Site.PrintArea(_site.Page(_site.SignedIn(), "ReqType=BL_PettyCash&pccSlno=1"))
        Assert.Contains("PETTY CASH PAYMENT VOUCHER", area)
        ' Items are numbered from 1 in row order, and 150.00 plus 50.00 makes the 200.00 total.
        Assert.Contains("1 Courier charges 150.00 2 Stationery 50.00", area)
        Assert.Contains("Total 200.00", area)
        Assert.Contains("Rupees Two Hundred", area)
        NoPlaceholderLeft(area)
        Dim large As String = Site.PrintArea(_site.Page(_site.SignedIn(), "ReqType=BL_PettyCash&pccSlno=2"))
        Assert.Contains("Total 12,345,678.90", large)
        ' The expected words must match the produced text character for character, including the
        ' paise part for the .90.
        Assert.Contains("Rupees One Crore Twenty Three Lakh Fourty Five Thousand Six Hundred and Seventy Eight and Ninety Paise Only", large)
    End Sub

    <Fact>
    Public Sub InvestigationOrdersListTheDaysOrders()
        Dim area As String = Site.PrintArea(_site.Page(_site.SignedIn(), "ReqType=INVESTIGATIONORDERS&PT_NO=P1001&mhCode=HO1&OrderDate=01/12/2026&type=All&ConsltDr=D1"))
        Assert.Contains("Order No: INV/01", area)
        Assert.Contains("Suresh Kumar (D1), MBBS MD", area)
        Assert.Contains("1 Blood Test 1 Fasting", area)
        Assert.Contains("2 X-Ray Chest (Requested for 2026-12-05)", area)
        NoPlaceholderLeft(area)
        ' With no record for D9 the doctor name is empty, leaving only the code in brackets, and
        ' every token must still be filled.
        Dim noDoctorRecord As String = Site.PrintArea(_site.Page(_site.SignedIn(), "ReqType=INVESTIGATIONORDERS&PT_NO=P1001&mhCode=HO1&OrderDate=03/12/2026&type=All&ConsltDr=D9"))
        Assert.Contains("Doctor: (D9)", noDoctorRecord)
        Assert.Contains("1 Ecg 1", noDoctorRecord)
        NoPlaceholderLeft(noDoctorRecord)
    End Sub

    ''' <summary>
    ''' Signs message with HMAC-SHA256, keyed by the ElAPISession value in src/web.config, and
    ''' returns the hash as lowercase hex without dashes.
    ''' </summary>
    Private Function Hmac(ByVal message As String) As String
        Dim config As XElement = XElement.Load(Path.Combine(_site.Root, "src", "web.config"))
        Dim secret As String = config.Descendants("add").First(Function(e) CStr(e.Attribute("key")) = "ElAPISession").Attribute("value").Value
        Using h As New HMACSHA256(Encoding.UTF8.GetBytes(secret))
            Return BitConverter.ToString(h.ComputeHash(Encoding.UTF8.GetBytes(message))).Replace("-", "").ToLower()
        End Using
    End Function

    <Fact>
    Public Sub BillApiPrintsAsThePortalUserAndRefusesAWrongHmacOrHospital()
        ' The message is the bill number and outlet code joined, "1" and "OU1"; a new client has
        ' no session, so the printed-by name comes from the API path.
        Dim text As String = Site.PdfText(_site.Page(_site.NewClient(), "ReqType=BL_PrintBillAPI&Bill_SLNO=1&oucode=OU1&HoCode=HO1&Session=" & Hmac("1OU1")))
        Assert.Contains("Printed by: Portal Desk", text)
        ' One query signs OU2 while sending OU1, the other signs correctly but names hospital HO2;
        ' both must be refused.
        For Each query As String In {"Bill_SLNO=1&oucode=OU1&HoCode=HO1&Session=" & Hmac("1OU2"), "Bill_SLNO=1&oucode=OU1&HoCode=HO2&Session=" & Hmac("1OU1")}
            Assert.StartsWith("Authentication failed", _site.Page(_site.NewClient(), "ReqType=BL_PrintBillAPI&" & query).Content.ReadAsStringAsync().Result)
        Next
    End Sub

    <Fact>
    Public Sub RefundApiPrintsTheRefundOnlyForItsHospital()
        Dim text As String = Site.PdfText(_site.Page(_site.NewClient(), "ReqType=OP_PrintRefundDetlAPI&bmcslno=1&rfcslno=1&HoCode=HO1&Session=" & Hmac("11")))
        Assert.Contains("Refund No: RF/0001", text)
        Assert.Contains("Printed by: Portal Desk", text)
        Assert.StartsWith("Authentication failed", _site.Page(_site.NewClient(), "ReqType=OP_PrintRefundDetlAPI&bmcslno=1&rfcslno=1&HoCode=HO2&Session=" & Hmac("11")).Content.ReadAsStringAsync().Result)
    End Sub

    ''' <summary>Posts the page back through btPrint, as its head script does, with hfbmcslno set.</summary>
    Friend Shared Function PostBackPrint(ByVal site As Site, ByVal client As HttpClient, ByVal query As String, ByVal billSlno As String) As HttpResponseMessage
        Dim page As HttpResponseMessage = site.Page(client, query)
        Dim html As String = page.Content.ReadAsStringAsync().Result
        ' __EVENTTARGET names btPrint so ASP.NET raises btPrint_ServerClick, which reads the bill
        ' number from hfbmcslno.
        Dim form As New Dictionary(Of String, String) From {{"__EVENTTARGET", "btPrint"}, {"__EVENTARGUMENT", ""}, {"hfbmcslno", billSlno}}
        For Each name As String In {"__VIEWSTATE", "__EVENTVALIDATION"}
            ' View state and event validation are copied from the page's hidden inputs; the
            ' pattern needs id before value, and finding neither leaves an empty value.
            form(name) = Text.RegularExpressions.Regex.Match(html, "id=""" & name & """ value=""([^""]*)""").Groups(1).Value
        Next
        ' Posts to the same URL with Printed=Y added.
        Return client.PostAsync(New Uri(page.RequestMessage.RequestUri, "?" & query & "&Printed=Y"), New FormUrlEncodedContent(form)).Result
    End Function

    <Fact>
    Public Sub PrintButtonRecordsOnePrint()
        Dim before As Long = _site.PrintCount(2)
        ' The page shows a petty-cash voucher, yet bill 2's count rises, because the handler uses
        ' only the hidden field.
        Assert.True(PostBackPrint(_site, _site.SignedIn(), "ReqType=BL_PettyCash&pccSlno=1", "2").IsSuccessStatusCode)
        Assert.Equal(before + 1, _site.PrintCount(2))
    End Sub

    <Fact>
    Public Sub SettledBillShowsTheBillAndCountsThePrint()
        Dim before As Long = _site.PrintCount(2)
        Dim area As String = Site.PrintArea(_site.Page(_site.SignedIn(), "ReqType=BL_SettledPrintBill&Bill_SLNO=2"))
        Assert.Contains("OP CREDIT BILL", area)
        Assert.Contains("Name: Mrs. Latha Menon", area)
        Assert.Contains("1 Consultation 1 250.00 0.00 250.00", area)
        Assert.Contains("Settled Amount 100.00", area)
        Assert.Contains("Pending Amount 150.00", area)
        NoPlaceholderLeft(area)
        Assert.Equal(before + 1, _site.PrintCount(2))
    End Sub

    <Fact>
    Public Sub AmountInWordsFollowsIndianGrouping()
        ' The page object is made outside any request, so GetInWords runs without a session; runs
        ' of spaces are collapsed before comparing.
        Dim page As New Billing_PrintBill()
        Assert.Equal("Twelve Lakh Thirty Four Thousand Five Hundred Sixty Seven Rupees only", Text.RegularExpressions.Regex.Replace(page.GetInWords(1234567), "\s+", " ").Trim())
        Dim gen As New Cylaza.Mediware.CAS.Core.GenFunction()
        ' With 2 decimal places, 1234.5 gives "Fifty Paise".
        Assert.Equal("Rupees One Thousand Two Hundred and Thirty Four and Fifty Paise Only", gen.NumberToWords(1234.5D, 2, "Rupees", "Paise"))
        ' 10000789 has empty lakh and thousand groups, so the words jump from One Crore to Seven
        ' Hundred.
        Assert.Equal("Rupees One Crore Seven Hundred and Eighty Nine", gen.NumberToWords(10000789D, 2, "Rupees", "Paise"))
    End Sub
End Class
