Imports System.Web
Imports System.Web.UI
Imports Cylaza.Mediware.CAS.Domain
Imports System.IO
Imports Cylaza.Mediware.PdfGenerator


Partial Class Billing_PrintBill
    Inherits System.Web.UI.Page

#Region "printrefund"
    ''' <summary>
    ''' Builds a refund receipt PDF for one bill and refund pair and writes it straight into the
    ''' response. It reads the RefundBalnencDetl.htm template, fills the header, insurance, item,
    ''' total and footer placeholders from the rows PrintRefundBalncItem returns, and hands the
    ''' filled HTML to PDFGenerator. Header fields come from the first returned row whatever its
    ''' billtype. Amounts and refund details come from the rows with billtype 'Refund'. Every amount
    ''' except quantities and GST percentages uses decimalCount, converted to Int32, as its number
    ''' of decimals.
    ''' </summary>
    Private Sub PrintRefundBalnceItem(ByVal bmcslno As String, ByVal rfcslno As String)
        Dim dtRefundBalncItem As New DataTable
        ' dtout and dtcount hold the outlet and counter lists used near the end for the [outlet]
        ' and [counter] placeholders.
        Dim dtout, dtcount, dtCurrency As DataTable
        Dim htmldata As String = ""
        Dim _blBill As New Cylaza.Mediware.CAS.Domain.BillingBLL
        dtout = New DataTable
        dtcount = New DataTable

        ' Serial number for the item table. It is incremented once per Refund row, so the first
        ' printed row is 1.
        Dim slno As Int32 = 0
        Dim dtPaidAmount As New DataTable

        Dim _regN As RegistrationBLL
        Dim htmlReport As New System.Text.StringBuilder
        Dim strInsdetl As New System.Text.StringBuilder()
        Dim oPBillBLL As New OPBillBLL

        Dim outflag As Boolean
        Dim prblesta As String

        ' toatlComp and totalRefund both add up BMN_NETAMT, CopayRefund adds up BDN_REFUNDAMT, and
        ' DeductibleAmtRefund adds up BMN_DISAMT. DeductibleAmtRefund is never assigned before the
        ' loop, but a Visual Basic local Double starts at 0.
        Dim toatlComp, totalRefund, CopayRefund, DeductibleAmtRefund As Double

        totalRefund = 0
        CopayRefund = 0
        toatlComp = 0
        ' These stay empty unless the currency table has a row. They are passed to NumberToWords
        ' for the amounts in words.
        Dim CurCode, CoinNotation As String

        Dim TaxRefund, CessRefund As Double
        TaxRefund = 0
        CessRefund = 0

        ' These Decimals are later assigned from strings. That implicit conversion compiles only
        ' with Option Strict off, and it parses the text using the current culture.
        Dim SgstMastRefund, CgstMastRefund As Decimal
        SgstMastRefund = 0
        CgstMastRefund = 0

        CoinNotation = ""
        CurCode = ""
        htmlReport.Append("")
        outflag = False
        prblesta = ""

        _regN = New Cylaza.Mediware.CAS.Domain.RegistrationBLL

        Dim printTables As PrintTableList
        printTables = New PrintTableList
        Dim printformat As New PrintTable

        Try
            ' The title is set first, so it stays set even if reading the template or the data
            ' fails.
            spTitle.InnerText = "Print Preview"

            ' Templates are read from the Html folder under the application root.
            Dim path As String = Server.MapPath("~") + "\Html\"
            Dim fileReader As System.IO.StreamReader
            Dim fName As New FileInfo(path + "RefundBalnencDetl.htm")
            ' OpenText throws if the template file is missing. The catch then logs the error and
            ' no PDF is written.
            fileReader = fName.OpenText()

            ' The template is HTML-decoded before any placeholder is replaced, so placeholders
            ' stored as entities in the file still match.
            htmldata = Server.HtmlDecode(fileReader.ReadToEnd())

            fileReader.Close()


            ' The print table layout, including the "[item List]" columns, is parsed from the
            ' decoded template before any placeholder is filled.
            printTables = _genFun.GetPrintTable(htmldata)


            dtCurrency = New OPBillBLL().GetCurrencyAsDt()
            If (dtCurrency.Rows.Count > 0) Then
                ' Appending "" turns a DBNull column into an empty string instead of throwing.
                CurCode = dtCurrency.Rows(0)("CURRANCY") & ""
                CoinNotation = dtCurrency.Rows(0)("COINNOTATION") & ""
            End If

            _genFun.HospitalInformation(htmldata, "")

            ' The result mixes rows with billtype 'Bill' and 'Refund'. Rows(0) of this table is
            ' used for the patient header and the bill type, whichever kind of row it is.
            dtRefundBalncItem = _blBill.PrintRefundBalncItem(bmcslno, rfcslno)
            Dim blupper As Boolean = False
            ' This marker in the template switches names, address, doctor, department, insurance
            ' and customer text to uppercase. Without it, most values print as stored, and the
            ' customer name and remarks use proper case.
            If htmldata.Contains("<!--[Uppercase=Y]-->") Then
                blupper = True
            End If

            ' If HoCode is missing from the session, ToString on Nothing throws and the catch ends
            ' the print. The flag is compared with "N" for the registration column and for tax,
            ' and with "Y" for the GST totals.
            Dim vatEnabled As String = oPBillBLL.GetVatEnabledFlag(HttpContext.Current.Session("HoCode").ToString())
            ' When the query returns no rows, nothing is written to the response and no PDF is
            ' produced.
            If (dtRefundBalncItem.Rows.Count > 0) Then
                htmldata = htmldata.Replace("[Patient Id]", dtRefundBalncItem.Rows(0)("PT_NO").ToString())
                If (blupper) Then
                    htmldata = htmldata.Replace("[PatientName]", StrConv(dtRefundBalncItem.Rows(0)("PTC_NAME").ToString(), VbStrConv.Uppercase))
                    If (dtRefundBalncItem.Rows(0)("BMC_LOADD1").ToString() <> "" And dtRefundBalncItem.Rows(0)("BMC_LOADD2").ToString() <> "") Then
                        htmldata = htmldata.Replace("[Address]", StrConv(dtRefundBalncItem.Rows(0)("BMC_LOADD1").ToString + "," + dtRefundBalncItem.Rows(0)("BMC_LOADD2").ToString, VbStrConv.Uppercase))
                    Else
                        htmldata = htmldata.Replace("[Address]", StrConv(dtRefundBalncItem.Rows(0)("BMC_LOADD1").ToString(), VbStrConv.Uppercase))
                    End If
                    htmldata = htmldata.Replace("[Ptype]", StrConv(dtRefundBalncItem.Rows(0)("ptc_desc").ToString(), VbStrConv.Uppercase))
                Else
                    htmldata = htmldata.Replace("[PatientName]", dtRefundBalncItem.Rows(0)("PTC_NAME").ToString())
                    If (dtRefundBalncItem.Rows(0)("BMC_LOADD1").ToString() <> "" And dtRefundBalncItem.Rows(0)("BMC_LOADD2").ToString() <> "") Then
                        htmldata = htmldata.Replace("[Address]", dtRefundBalncItem.Rows(0)("BMC_LOADD1").ToString + "," + dtRefundBalncItem.Rows(0)("BMC_LOADD2").ToString)
                    Else
                        htmldata = htmldata.Replace("[Address]", dtRefundBalncItem.Rows(0)("BMC_LOADD1").ToString())
                    End If
                    htmldata = htmldata.Replace("[Ptype]", dtRefundBalncItem.Rows(0)("ptc_desc").ToString())
                End If

                ' Prints the age in years and the gender together, for example "34 Y / " followed
                ' by the gender text.
                htmldata = htmldata.Replace("[Age]", dtRefundBalncItem.Rows(0)("PTN_YEARAGE").ToString() + " Y / " + GetGender(dtRefundBalncItem.Rows(0)("PTC_SEX")))
                ' Contact number, bill number, bill date and refund user are inserted as stored,
                ' with no case change or escaping.
                htmldata = htmldata.Replace("[contactno]", dtRefundBalncItem.Rows(0)("BMC_MOBILENO").ToString())
                ' The e-mail placeholder is always cleared.
                htmldata = htmldata.Replace("[email]", "")
                htmldata = htmldata.Replace("[Bill No]", dtRefundBalncItem.Rows(0)("BM_NO").ToString())
                htmldata = htmldata.Replace("[Bill Date]", dtRefundBalncItem.Rows(0)("billdate").ToString())
                htmldata = htmldata.Replace("[Refund user]", dtRefundBalncItem.Rows(0)("usc_name").ToString())
                If (blupper) Then
                    ' The "DR. " prefix is added even when DOC_NAME is empty.
                    htmldata = htmldata.Replace("[doctor]", "DR. " + StrConv(dtRefundBalncItem.Rows(0)("DOC_NAME").ToString(), VbStrConv.Uppercase))
                    htmldata = htmldata.Replace("[department]", StrConv(dtRefundBalncItem.Rows(0)("DPC_DESC").ToString(), VbStrConv.Uppercase))
                    ' A non-null customer name prints the label even when the name itself is an
                    ' empty string.
                    If Not IsDBNull(dtRefundBalncItem.Rows(0)("cuc_name")) Then
                        htmldata = htmldata.Replace("[Customer]", "Customer")
                        htmldata = htmldata.Replace("[CustomerName]", StrConv(dtRefundBalncItem.Rows(0)("cuc_name").ToString(), VbStrConv.Uppercase))
                    Else
                        htmldata = htmldata.Replace("[Customer]", String.Empty)
                        htmldata = htmldata.Replace("[CustomerName]", String.Empty)
                    End If
                Else
                    htmldata = htmldata.Replace("[doctor]", "Dr. " + dtRefundBalncItem.Rows(0)("DOC_NAME").ToString())
                    htmldata = htmldata.Replace("[department]", dtRefundBalncItem.Rows(0)("DPC_DESC").ToString())

                    If Not IsDBNull(dtRefundBalncItem.Rows(0)("cuc_name")) Then
                        htmldata = htmldata.Replace("[Customer]", "Customer")
                        htmldata = htmldata.Replace("[CustomerName]", StrConv(dtRefundBalncItem.Rows(0)("cuc_name").ToString(), VbStrConv.ProperCase))
                    Else
                        htmldata = htmldata.Replace("[Customer]", String.Empty)
                        htmldata = htmldata.Replace("[CustomerName]", String.Empty)
                    End If
                End If

                ' The PAN lookup is made only when the template asks for it.
                If htmldata.IndexOf("[PANCARD]") <> -1 Then
                    ' The PAN number is looked up by patient number through the registration
                    ' layer.
                    Dim strPanNumber As String = _regN.GetPANCardDetails(dtRefundBalncItem.Rows(0)("PT_NO").ToString())
                    htmldata = htmldata.Replace("[PANCARD]", strPanNumber)
                End If

                ' Only < and > are escaped in package and item descriptions.
                htmldata = htmldata.Replace("[Package]", dtRefundBalncItem.Rows(0)("pkc_desc").ToString().Replace("<", "&lt;").Replace(">", "&gt;"))

                ' The insurance block is built only for credit bills ("R"). Other types replace
                ' the placeholder with an empty line.
                If (dtRefundBalncItem.Rows(0)("BMC_CACR").ToString() = "R") Then
                    ' This block is three columns wide: insurance and policy on the first row, and
                    ' policy name and either the registration number or an empty cell on the
                    ' second.
                    strInsdetl.AppendLine("   <table style='width:79%;'>")
                    strInsdetl.AppendLine(" <tr>")
                    strInsdetl.AppendLine(" <td class='tdclass'>Insurance")
                    strInsdetl.AppendLine("   <span style='width:1%;font-weight:bold ;color:#000' valign='top'>:</span>")
                    If dtRefundBalncItem.Rows(0)("INC_DESC").ToString() <> "" Then
                        If blupper Then
                            strInsdetl.AppendLine("<span class='td3'>" & StrConv(dtRefundBalncItem.Rows(0)("INC_DESC").ToString(), VbStrConv.Uppercase) & "</span> ")
                        Else
                            strInsdetl.AppendLine("<span class='td3'>" & dtRefundBalncItem.Rows(0)("INC_DESC").ToString() & "</span> ")
                        End If

                    Else
                        strInsdetl.AppendLine("<span class='td3'></span> ")
                    End If
                    strInsdetl.AppendLine(" </td>")
                    strInsdetl.AppendLine(" <td class='tdclass'>Policy")
                    strInsdetl.AppendLine("   <span style='width:1%;font-weight:bold ;color:#000' valign='top'>:</span>")
                    If dtRefundBalncItem.Rows(0)("INS_POLICYNO").ToString() <> "" Then
                        strInsdetl.AppendLine(" <span class='td2'>" & dtRefundBalncItem.Rows(0)("INS_POLICYNO").ToString() & "</span>")
                    Else
                        strInsdetl.AppendLine(" <span class='td2'></span>")
                    End If
                    strInsdetl.AppendLine(" </td>")
                    strInsdetl.AppendLine(" </tr>")
                    strInsdetl.AppendLine(" <tr>")
                    strInsdetl.AppendLine(" <td class='tdclass'>Policy Name")
                    strInsdetl.AppendLine("   <span style='width:1%;font-weight:bold ;color:#000' valign='top'>:</span>")
                    If dtRefundBalncItem.Rows(0)("poc_name").ToString() <> "" Then
                        If blupper Then
                            strInsdetl.AppendLine(" <span class='td2'>" & StrConv(dtRefundBalncItem.Rows(0)("poc_name").ToString(), VbStrConv.Uppercase) & "</span>")
                        Else
                            strInsdetl.AppendLine(" <span class='td2'>" & dtRefundBalncItem.Rows(0)("poc_name").ToString() & "</span>")
                        End If

                    Else
                        strInsdetl.AppendLine(" <span class='td2'></span>")
                    End If
                    strInsdetl.AppendLine(" </td>")

                    ' Any flag other than "N", including an empty one, shows the customer GSTIN.
                    ' The else branch adds an empty cell so the second row still has two cells.
                    If vatEnabled <> "N" Then
                        strInsdetl.AppendLine(" <td class='tdclass'>Customer Reg. No")
                        strInsdetl.AppendLine("   <span style='width:1%;font-weight:bold ;color:#000' valign='top'>:</span>")
                        strInsdetl.AppendLine(" <span class='td2'>" + dtRefundBalncItem.Rows(0)("Cuc_Gstin").ToString() + "</span>")
                        strInsdetl.AppendLine(" </td>")
                    Else
                        strInsdetl.AppendLine(" <td class='td1'>")
                        strInsdetl.AppendLine("   <span style='width:1%;font-weight:bold ;color:#000' valign='top'></span>")
                        strInsdetl.AppendLine(" <span class='td2'></span>")
                        strInsdetl.AppendLine(" </td>")
                    End If

                    strInsdetl.AppendLine(" </tr>")
                    strInsdetl.AppendLine(" </table>")
                Else

                    ' For non-credit bills this leaves only a line break in the placeholder.
                    strInsdetl.AppendLine("")

                End If

                htmldata = htmldata.Replace("[InsuranceDetails]", strInsdetl.ToString())

                ' Header and row cells use the same Visible filter on the same field list, so
                ' columns stay aligned. Fields with an Id not listed in the row Select Case get a
                ' header but no cell.
                Dim printformatitem As PrintTable = printTables.GetPrintTable("[item List]")
                ' The table, header row and cell styles are copied as text from the parsed print
                ' table into the style attributes.
                htmlReport.AppendLine("<table id='tblproList'  cellspacing='0' cellpadding='2' style='" + printformatitem.TableStyle + "'>")
                htmlReport.AppendLine("<thead>")
                htmlReport.AppendLine("      <tr style='" + printformatitem.HeaderRowStyle + "' >")
                For Each printField As PrintField In printformatitem.Fields
                    If printField.Visible Then
                        htmlReport.AppendLine("        <th style='" & printField.HeaderStyle + printformatitem.HeaderDefaultCellStyle & "'>" & printField.Title & "</th>")
                    End If
                Next
                htmlReport.AppendLine("      </tr>")
                htmlReport.AppendLine("     </thead>")
                htmlReport.AppendLine("     <tbody >")
                Dim dtBillRows, dtRefundRows As DataTable
                Dim dr, Drw As DataRow
                ' Clone copies only the columns. Rows are copied in by ItemArray, so the source
                ' table is left unchanged.
                dtBillRows = dtRefundBalncItem.Clone()
                dtRefundRows = dtRefundBalncItem.Clone()
                For Each Drw In dtRefundBalncItem.Select("[billtype]='Bill'")
                    dr = dtBillRows.NewRow()
                    dr.ItemArray = Drw.ItemArray
                    dtBillRows.Rows.Add(dr)
                Next

                ' Only rows with billtype 'Refund' are listed and totalled on the receipt.
                For Each Drw In dtRefundBalncItem.Select("[billtype]='Refund'")
                    dr = dtRefundRows.NewRow()
                    dr.ItemArray = Drw.ItemArray
                    dtRefundRows.Rows.Add(dr)
                Next

                ' Every replacement from here on reads the first Refund row of dtRefundRows, so
                ' the data must hold at least one row with billtype 'Refund'. Without one, the
                ' first such read throws, the catch logs it and no PDF is sent.
                If dtRefundRows.Rows.Count > 0 Then
                    ' Select with no filter returns every Refund row in table order. That order
                    ' sets the serial numbers.
                    For Each DrR As DataRow In dtRefundRows.Select()
                        ' Serial numbers start at 1 and follow the order of the Refund rows.
                        slno += 1


                        htmlReport.AppendLine("<tr style='" + printformatitem.ItemRowStyle + "' >")
                        For Each printField As PrintField In printformatitem.Fields
                            If printField.Visible Then
                                Dim FieldName As String = printField.Id
                                Select Case FieldName

                                    Case "Sl#"
                                        htmlReport.AppendLine("<td style='" & printField.ItemStyle & printformatitem.ItemDefaultCellStyle & "'>" & slno & "</td>")
                                    Case "Description"
                                        ' Replace is called through late binding on the column
                                        ' value. A null description therefore throws and ends the
                                        ' print through the catch.
                                        htmlReport.AppendLine("<td style='" & printField.ItemStyle & printformatitem.ItemDefaultCellStyle & "'>" & DrR("PDC_DESC").Replace("<", "&lt;").Replace(">", "&gt;") & "</td>")
                                    Case "Qty"
                                        ' Quantity always uses two decimals whatever decimalCount
                                        ' is. The last FormatNumber argument, TriState.False,
                                        ' turns off digit grouping, so 1234.5 prints as "1234.50".
                                        htmlReport.AppendLine("<td style='" & printField.ItemStyle & printformatitem.ItemDefaultCellStyle & "'>" & FormatNumber(DrR("PDN_QTY"), 2, TriState.UseDefault, TriState.UseDefault, TriState.False) & "</td>")
                                    Case "UnitPrice"
                                        ' Per-row amounts turn off grouping. The footer totals
                                        ' pass UseDefault, so they group digits by the regional
                                        ' settings.
                                        htmlReport.AppendLine("<td style='" & printField.ItemStyle & printformatitem.ItemDefaultCellStyle & "'>" & FormatNumber(DrR("PDN_RATE"), Convert.ToInt32(decimalCount), TriState.UseDefault, TriState.UseDefault, TriState.False) & "</td>")
                                    Case "Gross"
                                        ' Gross = quantity × rate. For example, 2 × 150.00 =
                                        ' 300.00.
                                        htmlReport.AppendLine("<td style='" & printField.ItemStyle & printformatitem.ItemDefaultCellStyle & "'>" & FormatNumber(DrR("PDN_QTY") * DrR("PDN_RATE"), Convert.ToInt32(decimalCount), TriState.UseDefault, TriState.UseDefault, TriState.False) & "</td>")
                                    Case "Discount"
                                        htmlReport.AppendLine("<td style='" & printField.ItemStyle & printformatitem.ItemDefaultCellStyle & "'>" & FormatNumber(DrR("BMN_DISAMT"), Convert.ToInt32(decimalCount), TriState.UseDefault, TriState.UseDefault, TriState.False) & "</td>")
                                    Case "NetAmount"
                                        htmlReport.AppendLine("<td style='" & printField.ItemStyle & printformatitem.ItemDefaultCellStyle & "'>" & FormatNumber(DrR("BMN_NETAMT"), Convert.ToInt32(decimalCount), TriState.UseDefault, TriState.UseDefault, TriState.False) & "</td>")
                                    Case "Tax"
                                        ' The tax description is inserted as stored, with no
                                        ' number formatting.
                                        htmlReport.AppendLine("<td style='" & printField.ItemStyle & printformatitem.ItemDefaultCellStyle & "'>" & DrR("TaxDesc") & "</td>")
                                    Case "TaxAmt"
                                        htmlReport.AppendLine("<td style='" & printField.ItemStyle & printformatitem.ItemDefaultCellStyle & "'>" + FormatNumber(DrR("RefundTaxAmt"), Convert.ToInt32(decimalCount), TriState.UseDefault, TriState.UseDefault, TriState.False) & "</td>")
                                    Case "CessAmt"
                                        htmlReport.AppendLine("<td style='" & printField.ItemStyle & printformatitem.ItemDefaultCellStyle & "'>" + FormatNumber(DrR("Cessamt"), Convert.ToInt32(decimalCount), TriState.UseDefault, TriState.UseDefault, TriState.False) & "</td>")
                                    Case "TotalAmt"
                                        ' The row total is net plus refund tax and leaves cess
                                        ' out. For example, 300.00 + 36.00 = 336.00.
                                        htmlReport.AppendLine("<td style='" & printField.ItemStyle & printformatitem.ItemDefaultCellStyle & "'>" + FormatNumber(DrR("BMN_NETAMT") + DrR("RefundTaxAmt"), Convert.ToInt32(decimalCount), TriState.UseDefault, TriState.UseDefault, TriState.False) & "</td>")

                                    Case "CGST%"
                                        ' The per-row CGST and SGST cells always print zero. The
                                        ' real GST totals come from the master columns read after
                                        ' the loop.
                                        htmlReport.AppendLine("<td style='" & printField.ItemStyle & printformatitem.ItemDefaultCellStyle & "'>" + FormatNumber(0, 2, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault) + "</td>")
                                    Case "CGSTAmt"
                                        htmlReport.AppendLine("<td style='" & printField.ItemStyle & printformatitem.ItemDefaultCellStyle & "'>" + FormatNumber(0, Convert.ToInt32(decimalCount), TriState.UseDefault, TriState.UseDefault, TriState.False) + "</td>")
                                    Case "SGST%"
                                        htmlReport.AppendLine("<td style='" & printField.ItemStyle & printformatitem.ItemDefaultCellStyle & "'>" + FormatNumber(0, 2, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault) + "</td>")
                                    Case "SGSTAmt"
                                        htmlReport.AppendLine("<td style='" & printField.ItemStyle & printformatitem.ItemDefaultCellStyle & "'>" + FormatNumber(0, Convert.ToInt32(decimalCount), TriState.UseDefault, TriState.UseDefault, TriState.False) + "</td>")

                                End Select
                            End If


                        Next
                        htmlReport.AppendLine("</tr>")
                        toatlComp += Convert.ToDouble(DrR("BMN_NETAMT").ToString())
                        totalRefund += Convert.ToDouble(DrR("BMN_NETAMT").ToString())
                        CopayRefund += Convert.ToDouble(DrR("BDN_REFUNDAMT").ToString())
                        DeductibleAmtRefund += Convert.ToDouble(DrR("BMN_DISAMT").ToString())
                        ' TaxRefund and CessRefund feed the footer [Tax], [Cess] and [TotalAmount]
                        ' values.
                        TaxRefund += Convert.ToDouble(DrR("RefundTaxAmt").ToString())
                        CessRefund += Convert.ToDouble(DrR("Cessamt").ToString())
                    Next

                    ' Master CGST and SGST values come from the first Refund row only and are not
                    ' summed across rows.
                    CgstMastRefund = dtRefundRows.Rows(0)("CGSTAMTMAST").ToString()
                    SgstMastRefund = dtRefundRows.Rows(0)("SGSTAMTMAST").ToString()

                End If

                ' The table is closed even when there are no Refund rows, but the next reads of
                ' dtRefundRows.Rows(0) would then throw.
                htmlReport.AppendLine("        </tbody></table>")
                htmldata = htmldata.Replace("[item List]", htmlReport.ToString())
                ' Both net placeholders get the same summed net amount.
                htmldata = htmldata.Replace("[Net Amount]", FormatNumber(totalRefund, Convert.ToInt32(decimalCount), TriState.UseDefault, TriState.UseDefault, TriState.UseDefault))
                ' Gross is the master BMN_GROAMT of the first Refund row. Discount and net are
                ' sums over the listed rows.
                htmldata = htmldata.Replace("[gross]", FormatNumber(dtRefundRows.Rows(0)("BMN_GROAMT").ToString(), Convert.ToInt32(decimalCount), TriState.UseDefault, TriState.UseDefault, TriState.UseDefault))
                ' The [discount] value is the sum of the per-row BMN_DISAMT values.
                htmldata = htmldata.Replace("[discount]", FormatNumber(DeductibleAmtRefund, Convert.ToInt32(decimalCount), TriState.UseDefault, TriState.UseDefault, TriState.UseDefault))
                htmldata = htmldata.Replace("[NetAmnt]", FormatNumber(totalRefund, Convert.ToInt32(decimalCount), TriState.UseDefault, TriState.UseDefault, TriState.UseDefault))

                ' The paid amount and its label appear only for cash bills ("C"). Other types
                ' print "0" and a blank label.
                If (dtRefundBalncItem.Rows(0)("BMC_CACR").ToString() = "C") Then

                    ' The payable amount is the string value of RPN_PTPAYABLE from the first
                    ' Refund row. FormatNumber converts it to a number.
                    htmldata = htmldata.Replace("[payamt]", FormatNumber(dtRefundRows.Rows(0)("RPN_PTPAYABLE").ToString(), Convert.ToInt32(decimalCount), TriState.UseDefault, TriState.UseDefault, TriState.UseDefault))
                    htmldata = htmldata.Replace("[PaidAmount]", "Paid Amount")

                Else
                    htmldata = htmldata.Replace("[PaidAmount]", "")
                    htmldata = htmldata.Replace("[payamt]", "0")
                End If
                ' The refund figure is the first Refund row's REFUNDAMT, not the sum of the listed
                ' rows.
                htmldata = htmldata.Replace("[refund]", FormatNumber(dtRefundRows.Rows(0)("REFUNDAMT"), Convert.ToInt32(decimalCount), TriState.UseDefault, TriState.UseDefault, TriState.UseDefault))

                ' Non-insured amount = refund − (co-payment + deductible). For example, 1000 −
                ' (100 + 50) = 850. It is printed only for credit bills ("R").
                Dim nonInsuredAmount As Double = Convert.ToDouble(dtRefundRows.Rows(0)("REFUNDAMT")) - (If(IsDBNull(dtRefundRows.Rows(0)("RPN_TOTCOPAYMENT")), 0, Convert.ToDouble(dtRefundRows.Rows(0)("RPN_TOTCOPAYMENT"))) + If(IsDBNull(dtRefundRows.Rows(0)("BMN_TOTDEDUCT")), 0, Convert.ToDouble(dtRefundRows.Rows(0)("BMN_TOTDEDUCT"))))
                ' [UserName] is the user logged in to this session. [User] is the user stored on
                ' the refund row.
                htmldata = htmldata.Replace("[UserName]", Session("UserName").ToString())
                htmldata = htmldata.Replace("[User]", dtRefundRows.Rows(0)("Usc_Name").ToString())
                htmldata = htmldata.Replace("[RefundNo]", dtRefundRows.Rows(0)("BM_NO").ToString())
                If Not IsDBNull(dtRefundRows.Rows(0)("refundDate")) Then
                    ' The refund date uses the same 12-hour pattern with AM/PM as the print date.
                    Dim refundDatestr As String = _genFun.GetDateString(CType(dtRefundRows.Rows(0)("refundDate"), Date), "dd/MM/yyyy hh:mm:ss tt")
                    htmldata = htmldata.Replace("[RefundDate]", refundDatestr)
                Else
                    htmldata = htmldata.Replace("[RefundDate]", String.Empty)
                End If

                Dim totalAmt As Double = 0
                ' The footer total adds tax and cess to the summed net. The TotalAmt column adds
                ' only tax. For example, net 300.00 + tax 36.00 + cess 6.00 gives 342.00 here,
                ' while the row shows 336.00.
                totalAmt = totalRefund + TaxRefund + CessRefund
                htmldata = htmldata.Replace("[TotalAmount]", FormatNumber(totalAmt, Convert.ToInt32(decimalCount), TriState.UseDefault, TriState.UseDefault, TriState.UseDefault))
                ' Only credit bills ("R") get the computed non-insured amount. Every other type
                ' prints "0".
                If (dtRefundBalncItem.Rows(0)("BMC_CACR").ToString() = "R") Then

                    htmldata = htmldata.Replace("[NonInsuredAmount]", FormatNumber(nonInsuredAmount, Convert.ToInt32(decimalCount), TriState.UseDefault, TriState.UseDefault, TriState.UseDefault))
                Else
                    htmldata = htmldata.Replace("[NonInsuredAmount]", "0")
                End If
                Dim coPayMt As Decimal = 0
                Dim deductibleMt As Decimal = 0
                ' A null co-payment or deductible counts as zero in the combined figure.
                If Not IsDBNull(dtRefundRows.Rows(0)("RPN_TOTCOPAYMENT")) Then

                    coPayMt = dtRefundRows.Rows(0)("RPN_TOTCOPAYMENT")
                End If
                If Not IsDBNull(dtRefundRows.Rows(0)("BMN_TOTDEDUCT")) Then
                    deductibleMt = dtRefundRows.Rows(0)("BMN_TOTDEDUCT")
                End If
                ' This uses the same first-row co-payment and deductible that are subtracted in
                ' nonInsuredAmount. With 100 and 50 it prints 150, while a 1000 refund gives a
                ' non-insured amount of 850.
                htmldata = htmldata.Replace("[CopDeduct]", FormatNumber(coPayMt + deductibleMt, Convert.ToInt32(decimalCount), TriState.UseDefault, TriState.UseDefault, TriState.UseDefault))

                Dim Outletid, CountID As String
                Outletid = ""
                CountID = ""
                ' The outlet name comes from the session outlet code when one is set and found.
                ' Otherwise it comes from the bill row, and so does the counter.
                dtout = _blBill.GetOutlets(Session("HoCode"))
                If dtout.Rows.Count > 0 Then
                    Dim dfr() As DataRow
                    If Len(Session("OutletCode")) > 0 Then
                        dfr = dtout.Select("[OU_CODE] ='" & Session("OutletCode") & "'")
                        ' The outlet uses the first column of the matched row. The counter uses
                        ' the second.
                        Outletid = If(dfr.Length > 0, dfr(0)(0).ToString(), dtRefundBalncItem.Rows(0)("OUC_DESC").ToString())
                    Else
                        Outletid = dtRefundBalncItem.Rows(0)("OUC_DESC").ToString()
                    End If
                End If
                ' The counter list comes from the same HoCode. An empty list leaves CountID empty,
                ' as with the outlet.
                dtcount = _blBill.GetCounter(Session("HoCode"))
                If dtcount.Rows.Count > 0 Then
                    Dim dfr() As DataRow
                    ' The counter lookup is gated on OutletCode being set, just like the outlet
                    ' lookup, but it matches on CounterCode.
                    If Len(Session("OutletCode")) > 0 Then
                        dfr = dtcount.Select("[CN_CODE] ='" & Session("CounterCode") & "'")
                        CountID = If(dfr.Length > 0, dfr(0)(1).ToString(), dtRefundBalncItem.Rows(0)("CNC_DESC").ToString())

                    Else
                        CountID = dtRefundBalncItem.Rows(0)("CNC_DESC").ToString()
                    End If
                End If
                ' These placeholders are replaced even when empty, so they never reach the PDF.
                htmldata = htmldata.Replace("[outlet]", Outletid)
                htmldata = htmldata.Replace("[counter]", CountID)
                Dim totalrefund2 As Double
                ' Only the first Refund row's REFUNDAMT is spelled out, not the summed net.
                totalrefund2 = IIf(IsDBNull(dtRefundRows.Rows(0)("REFUNDAMT")), 0, Convert.ToDouble(dtRefundRows.Rows(0)("REFUNDAMT")))
                ' "NIL" is printed for a zero or negative refund.
                If totalrefund2 > 0.0 Then
                    ' The amount is spelled out with decimalCount decimals and the currency and
                    ' coin words read earlier.
                    Dim Refund_InWords As String = _genFun.NumberToWords(totalrefund2, Convert.ToInt32(decimalCount), CurCode, CoinNotation)
                    htmldata = htmldata.Replace("[PtPayableInWords]", Refund_InWords)
                Else
                    htmldata = htmldata.Replace("[PtPayableInWords]", "NIL")
                End If
                ' [rem] is set to the outlet name only when outflag is True. A non-empty value is
                ' put in front of the label, so outlet "X" gives "X - CASH REFUND".
                Dim [rem] As String = ""
                If (outflag = True) Then
                    [rem] = Outletid
                End If
                ' Only these five codes set a bill type label, with " (Cancelled)" appended when
                ' BMC_CANCEL is "C". Any other code leaves the placeholder in the output.
                Select Case dtRefundBalncItem.Rows(0)("BMC_CACR").ToString()
                    Case "O"
                        ' The bill type code comes from the first row of the full result, but the
                        ' cancel flag comes from the first Refund row.
                        htmldata = htmldata.Replace("[Billtype]", IIf([rem] = "", "", [rem] + " - ") & "OP CREDIT REFUND" & If(IsDBNull(dtRefundRows.Rows(0)("BMC_CANCEL")), "", If(dtRefundRows.Rows(0)("BMC_CANCEL") = "C", " (Cancelled)", "")))
                    Case "C"
                        htmldata = htmldata.Replace("[Billtype]", IIf([rem] = "", "", [rem] + " - ") & "CASH REFUND" & If(IsDBNull(dtRefundRows.Rows(0)("BMC_CANCEL")), "", If(dtRefundRows.Rows(0)("BMC_CANCEL") = "C", " (Cancelled)", "")))
                    Case "R"
                        htmldata = htmldata.Replace("[Billtype]", IIf([rem] = "", "", [rem] + " - ") & "CREDIT REFUND" & If(IsDBNull(dtRefundRows.Rows(0)("BMC_CANCEL")), "", If(dtRefundRows.Rows(0)("BMC_CANCEL") = "C", " (Cancelled)", "")))
                    Case "M"
                        htmldata = htmldata.Replace("[Billtype]", IIf([rem] = "", "", [rem] + " - ") & "COMPLIMENTARY REFUND" & If(IsDBNull(dtRefundRows.Rows(0)("BMC_CANCEL")), "", If(dtRefundRows.Rows(0)("BMC_CANCEL") = "C", " (Cancelled)", "")))
                    Case "I"
                        htmldata = htmldata.Replace("[Billtype]", IIf([rem] = "", "", [rem] + " - ") & "IP CREDIT REFUND" & If(IsDBNull(dtRefundRows.Rows(0)("BMC_CANCEL")), "", If(dtRefundRows.Rows(0)("BMC_CANCEL") = "C", " (Cancelled)", "")))

                End Select
                Dim ClaimedAmount As Double
                ' The claimed amount is bmn_credit from the first Refund row. A null value counts
                ' as zero.
                ClaimedAmount = If(IsDBNull(dtRefundRows.Rows(0)("bmn_credit")), 0, Convert.ToDouble(dtRefundRows.Rows(0)("bmn_credit")))
                ' The claimed amount in words and figures appears only when bmn_credit is
                ' positive. Otherwise the words are blank and the figure is "0".
                If ClaimedAmount > 0.0 Then
                    Dim ClaimedAmount_InWords As String = _genFun.NumberToWords(ClaimedAmount, Convert.ToInt32(decimalCount), CurCode, CoinNotation)
                    htmldata = htmldata.Replace("[ClaimedAmountInWords]", ClaimedAmount_InWords + " ")
                    htmldata = htmldata.Replace("[ClaimedAmount]", FormatNumber(ClaimedAmount, Convert.ToInt32(decimalCount), TriState.UseDefault, TriState.UseDefault, TriState.UseDefault))
                Else
                    htmldata = htmldata.Replace("[ClaimedAmountInWords]", "")
                    htmldata = htmldata.Replace("[ClaimedAmount]", "0")
                End If

                ' The MhCode placeholder gets the session HoCode, not a value from the bill.
                htmldata = htmldata.Replace("[MhCode]", Session("HoCode").ToString())


                ' "Y" shows the GST totals and tax and cess. "N" hides both. Any other value, such
                ' as an empty one, leaves the GST headings blank with zeros but still shows tax
                ' and cess.
                If vatEnabled.Trim() = "Y" Then
                    htmldata = htmldata.Replace("[CgstHead]", "CGST Total")
                    htmldata = htmldata.Replace("[SgstHead]", "SGST Total")

                    htmldata = htmldata.Replace("[CgstMast]", FormatNumber(CgstMastRefund, Convert.ToInt32(decimalCount), TriState.UseDefault, TriState.UseDefault, TriState.False))

                    htmldata = htmldata.Replace("[SgstMast]", FormatNumber(SgstMastRefund, Convert.ToInt32(decimalCount), TriState.UseDefault, TriState.UseDefault, TriState.False))
                Else
                    htmldata = htmldata.Replace("[CgstHead]", "")
                    htmldata = htmldata.Replace("[SgstHead]", "")

                    htmldata = htmldata.Replace("[CgstMast]", "0")
                    htmldata = htmldata.Replace("[SgstMast]", "0")
                End If

                ' The flag is trimmed here before it is compared, so "N " also hides tax and cess.
                If vatEnabled.Trim() = "N" Then
                    htmldata = htmldata.Replace("[TaxHead]", "")
                    htmldata = htmldata.Replace("[Tax]", "0")
                    htmldata = htmldata.Replace("[CessHead]", "")
                    htmldata = htmldata.Replace("[Cess]", "0")

                Else
                    htmldata = htmldata.Replace("[TaxHead]", "Tax")
                    htmldata = htmldata.Replace("[Tax]", FormatNumber(TaxRefund, Convert.ToInt32(decimalCount), TriState.UseDefault, TriState.UseDefault, TriState.UseDefault))
                    htmldata = htmldata.Replace("[CessHead]", "Cess")
                    htmldata = htmldata.Replace("[Cess]", FormatNumber(CessRefund, Convert.ToInt32(decimalCount), TriState.UseDefault, TriState.UseDefault, TriState.UseDefault))

                End If
                If Not IsDBNull(dtRefundRows.Rows(0)("RFC_REMARKS")) Then
                    ' The remarks are prefixed with "Remarks:" and no space, and converted to
                    ' proper case.
                    htmldata = htmldata.Replace("[Remarks]", "Remarks:" + StrConv(dtRefundRows.Rows(0)("RFC_REMARKS").ToString(), VbStrConv.ProperCase))
                Else
                    htmldata = htmldata.Replace("[Remarks]", String.Empty)
                End If

                ' The hh and tt format gives a 12-hour time with an AM/PM marker.
                htmldata = htmldata.Replace("[PrintDate]", DateTime.Now.ToString("dd/MM/yyyy hh:mm:ss tt"))


                Dim objPdfGen As New PDFGenerator()
                objPdfGen.SourceHtmlString = htmldata
                ' The file name uses the current time to the second. hh is a 12-hour hour with no
                ' AM/PM, so 01:05:09 and 13:05:09 on the same day give the same name.
                Dim pdfFileName As String = "res_" & DateTime.Now.ToString("dd_MM_yy_hh_mm_ss") & ".pdf"
                ' The inline disposition asks the browser to show the PDF rather than save it.
                Response.ContentType = "application/pdf"
                ' Response.AddHeader adds the content-disposition header to the response.
                Response.AddHeader("content-disposition", "inline;filename=" & pdfFileName)
                ' The output goes into the current response. The page's other output is not
                ' cleared here.
                Response.Write(objPdfGen.GeneratePdfDocument(True))

                ' On a generator error, the log gets both the error text and the whole filled
                ' HTML, including patient details.
                If objPdfGen.ErrorString() <> "" Then
                    _genFun.AddToLogFile("printbill ; method name : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & ", exception name: " & objPdfGen.ErrorString(), Nothing)
                    _genFun.AddToLogFile("printbill ; method name : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & ", html content: " & htmldata, Nothing)
                End If
                objPdfGen.DebugMode = False


            End If
        Catch ex As Exception
            ' The log entry holds only the message and the request URL. The method then returns
            ' without writing a PDF.
            _genFun.AddToLogFile("Method : " + System.Reflection.MethodInfo.GetCurrentMethod.Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl, ex)
        End Try

    End Sub
#End Region
End Class
