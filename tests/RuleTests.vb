Imports System.IO
Imports System.Text.RegularExpressions
Imports Cylaza.Mediware.CAS.Core
Imports Xunit

''' <summary>The rules the print jobs rest on, and the mistakes each job checks for.</summary>
<Collection("site")>
Public Class RuleTests
    ''' <summary>
    ''' The "site" collection hands every test class in it one shared Site and database, so each
    ''' test that changes rows puts them back in a Finally block, even when an assertion throws.
    ''' </summary>
    Private ReadOnly _site As Site

    Public Sub New(ByVal site As Site)
        _site = site
    End Sub

    ''' <summary>
    ''' Each call signs in a new client as userCode (U1 by default), fetches PrintBill.aspx with the
    ''' query and returns the PDF text; PdfText fails the test when the body is not a PDF.
    ''' </summary>
    Private Function Bill(ByVal query As String, Optional ByVal userCode As String = "U1") As String
        Return Site.PdfText(_site.Page(_site.SignedIn(userCode), query))
    End Function

    <Fact>
    Public Sub DuplicateMarkNeedsTwoStoredPrintsAndNoOriginalPrintRight()
        ' With a stored count of 1, the first print from U1 is expected without the mark and the
        ' next one with it, while user U3 is expected to get no mark at all.
        Try
            _site.Scalar("UPDATE BILLMASTER SET BMN_PRINTCOUNT = 1 WHERE BM_SLNO = 3")
            Assert.DoesNotContain("Duplicate Bill", Bill("ReqType=BL_PrintBill&Bill_SLNO=3"))
            Assert.Contains("CASH BILL Duplicate Bill", Bill("ReqType=BL_PrintBill&Bill_SLNO=3"))
            Assert.DoesNotContain("Duplicate Bill", Bill("ReqType=BL_PrintBill&Bill_SLNO=3", "U3"))
        Finally
            ' Resets bill 3 to a count of 0, so tests that print bill 3 later are not affected by
            ' this test.
            _site.Scalar("UPDATE BILLMASTER SET BMN_PRINTCOUNT = 0 WHERE BM_SLNO = 3")
        End Try
    End Sub

    <Fact>
    Public Sub ReprintTakesTheRefundedShareOfADiscountedLine()
        Dim text As String = Bill("ReqType=BL_PrintBill&ReprintNew=Y&Bill_SLNO=3")
        ' 3 x 200 less 10%: the refund of 180 carries 20 of the 60 discount, leaving 2 units.
        Assert.Contains("1 X-Ray Chest 2.00 200.00 400.00 40.00 360.00", text)
        Assert.Contains("Payable Amount 360.00", text)
        ' The plain print, without ReprintNew=Y, still shows all 3 units at 540.00, so the reprint
        ' changes only what is printed and not the stored bill.
        Assert.Contains("1 X-Ray Chest 3.00 200.00 600.00 60.00 540.00", Bill("ReqType=BL_PrintBill&Bill_SLNO=3"))
    End Sub

    <Fact>
    Public Sub OpCreditBillShowsSettledAndPendingFlooredAtZero()
        ' The expected text implies bill 2 nets 250: 100 settled leaves 150 pending, and 300
        ' settled would give -50, which prints as 0.00. Bill 3 is expected to print unformatted
        ' zeros.
        Try
            Dim text As String = Bill("ReqType=BL_PrintBill&Bill_SLNO=2")
            Assert.Contains("Settled Amount 100.00 Pending Amount 150.00", text)
            _site.Scalar("UPDATE BILLMASTER SET BMN_ARNAMOUNT = 300 WHERE BM_SLNO = 2")
            Assert.Contains("Settled Amount 300.00 Pending Amount 0.00", Bill("ReqType=BL_PrintBill&Bill_SLNO=2"))
            Assert.Contains("Settled Amount 0 Pending Amount 0", Bill("ReqType=BL_PrintBill&Bill_SLNO=3"))
        Finally
            _site.Scalar("UPDATE BILLMASTER SET BMN_ARNAMOUNT = 100 WHERE BM_SLNO = 2")
        End Try
    End Sub

    <Fact>
    Public Sub TaxLinesFollowTheHospitalsGstSetting()
        ' The UPDATE has no WHERE clause, so it turns GST off for every hospital row, and the
        ' Finally block sets every row back to 'Y'. The checks are case-sensitive, which pins
        ' "Cgst Total" on the bill and "CGST Total" on the refund.
        Try
            Dim text As String = Bill("ReqType=BL_PrintBill&Bill_SLNO=1")
            Assert.Contains("VAT Registration Number GSTIN-HOSP-001", text)
            Assert.Contains("Cgst Total 15.00", text)
            Assert.Contains("CGST Total 10.00", Bill("ReqType=OP_PrintRefundDetl&bmcslno=1&rfcslno=1"))
            _site.Scalar("UPDATE MULTIHOSPITAL SET MHC_GST = 'N'")
            text = Bill("ReqType=BL_PrintBill&Bill_SLNO=1")
            Assert.DoesNotContain("VAT Registration Number", text)
            Assert.DoesNotContain("Cgst Total", text)
            Dim refund As String = Bill("ReqType=OP_PrintRefundDetl&bmcslno=1&rfcslno=1")
            Assert.DoesNotContain("CGST Total", refund)
            Assert.DoesNotContain("Tax 20.00", refund)
        Finally
            _site.Scalar("UPDATE MULTIHOSPITAL SET MHC_GST = 'Y'")
        End Try
    End Sub

    <Fact>
    Public Sub PaymentSplitListsCashAndCardOnlyWhenBothArePaid()
        ' The fixture pays 1,430 in cash and 500 by card, 1,930 in all. The update moves the whole
        ' 1,930 to cash and clears the card codes on every payment row, so the total stays the
        ' same and only the split changes.
        Try
            Dim text As String = Bill("ReqType=BL_PrintBill&Bill_SLNO=1")
            Assert.Contains("Cash & Card Cash,Credit Card", text)
            Assert.Matches("Cash 1,430.00[\s\S]*Credit Card 500.00", text)
            _site.Scalar("UPDATE PAYMENT SET BPN_CASH = 1930, BPN_CARD = 0, BP_CODE = NULL, BK_CODE = NULL")
            Assert.DoesNotContain("Credit Card", Bill("ReqType=BL_PrintBill&Bill_SLNO=1"))
        Finally
            _site.Scalar("UPDATE PAYMENT SET BPN_CASH = 1430, BPN_CARD = 500, BP_CODE = 'CC', BK_CODE = 'B1'")
        End Try
    End Sub

    <Fact>
    Public Sub PrintTableSettingsAreReadInOrderWithDefaults()
        ' The settings sit inside an HTML comment. The asserts expect fields in document order, a
        ' Title that falls back to the Id, Visible true unless set, "" for a missing style, and
        ' Nothing for an unknown table name.
        Dim tables = New GenFunction().GetPrintTable("<p>x</p><!--<PrintTable Name=""[item List]"" TableStyle=""width:100%;"">" &
            "<Field Id=""Qty"" ItemStyle=""text-align:right;"" /><Field Id=""Sl#"" Title=""No"" Visible=""false"" /></PrintTable>-->")
        Dim table = tables.GetPrintTable("[item List]")
        Assert.Equal("width:100%;", table.TableStyle)
        Assert.Equal("", table.HeaderRowStyle)
        Assert.Equal({"Qty", "Sl#"}, table.Fields.Select(Function(f) f.Id))
        Assert.Equal("Qty", table.Fields(0).Title)
        Assert.True(table.Fields(0).Visible)
        Assert.Equal("text-align:right;", table.Fields(0).ItemStyle)
        Assert.False(table.Fields(1).Visible)
        Assert.Null(tables.GetPrintTable("[other]"))
    End Sub

    <Fact>
    Public Sub PageResourceSlicesRunEndToEnd()
        ' Each offset/length pair in the page code must start where the previous pair ended,
        ' starting at 0, and the pairs together must cover exactly the length of the resource
        ' file.
        Dim code As String = File.ReadAllText(Path.Combine(_site.Root, "src", "PrintBill.GenderAndPageClass.aspx.vb"))
        Dim resource As Byte() = File.ReadAllBytes(Path.Combine(_site.Root, "src", "PrintBill.aspx.txt"))
        Dim expected As Integer = 0
        For Each slice As Match In Regex.Matches(code, "(?:WriteUTF8ResourceString\(__w, |CreateResourceBasedLiteralControl\()(\d+), (\d+)")
            Assert.Equal(expected, CInt(slice.Groups(1).Value))
            expected += CInt(slice.Groups(2).Value)
        Next
        Assert.Equal(expected, resource.Length)
        ' Every byte must lie between tab and '~', so decoding as ASCII maps one byte to one
        ' character and the offsets below are character positions too.
        Assert.All(resource, Sub(b) Assert.InRange(b, CByte(9), CByte(126)))
        ' Values written between head slices land inside string literals: each slice before one ends in a quote.
        Dim text As String = System.Text.Encoding.ASCII.GetString(resource)
        ' The offsets are fixed slice boundaries; whitespace is trimmed before the quote is
        ' checked.
        Assert.EndsWith("'", text.Substring(0, 614).TrimEnd())
        Assert.EndsWith("'", text.Substring(0, 6809).TrimEnd())
        Assert.StartsWith("')", text.Substring(9930))
    End Sub

    <Fact>
    Public Sub UnknownNumbersPrintNothingAndCountNothing()
        ' One client serves every request. The snapshot joins every bill's print count into a
        ' single value, so any change from the unknown numbers or the post-back would make the
        ' final comparison fail.
        Dim client = _site.SignedIn()
        Dim counts As Object = _site.Scalar("SELECT group_concat(BMN_PRINTCOUNT) FROM BILLMASTER")
        Assert.NotEqual("application/pdf", _site.Page(client, "ReqType=BL_PrintBill&Bill_SLNO=999").Content.Headers.ContentType.MediaType)
        Assert.NotEqual("application/pdf", _site.Page(client, "ReqType=OP_PrintRefundDetl&bmcslno=1&rfcslno=999").Content.Headers.ContentType.MediaType)
        ' The HTML jobs are expected to render an empty print area for unknown numbers rather than
        ' an error.
        Assert.Equal("", Site.PrintArea(_site.Page(client, "ReqType=BL_PettyCash&pccSlno=999")).Trim())
        Assert.Equal("", Site.PrintArea(_site.Page(client, "ReqType=INVESTIGATIONORDERS&PT_NO=P1001&mhCode=HO1&OrderDate=02/12/2026&type=All&ConsltDr=D1")).Trim())
        Assert.Equal("", Site.PrintArea(_site.Page(client, "ReqType=BL_SettledPrintBill&Bill_SLNO=999")).Trim())
        Assert.True(JobTests.PostBackPrint(_site, client, "ReqType=BL_PettyCash&pccSlno=1", "").IsSuccessStatusCode)
        Assert.Equal(counts, _site.Scalar("SELECT group_concat(BMN_PRINTCOUNT) FROM BILLMASTER"))
    End Sub
End Class
