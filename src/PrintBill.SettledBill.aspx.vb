' Builds a printable HTML copy of a settled bill and puts it on the page. SettledPrintBill loads
' an HTML template from the site's Html folder and fills its bracketed placeholders from the bill
' rows returned by BillingBLL. It then adds an item table built row by row, amount summaries, the
' amount in words and the currency name. After the markup is assigned to PrintAreaDiv, the bill's
' stored print count is raised by one, and that count decides whether later prints carry the
' duplicate mark. Any exception is logged and swallowed, so a failed print leaves the div
' unchanged.
Imports System.Data
Imports System.IO
Imports System.Data.Sql
Imports System.Data.SqlClient

Imports System.Web
Imports System.Net.Mail
Imports System.Text
Imports Cylaza.Mediware.CAS.Domain
Imports Cylaza.Mediware.CAS.Core
Imports Cylaza.Mediware.CAS


Partial Class Billing_PrintBill
    Inherits System.Web.UI.Page


    ''' <summary>
    ''' billslno is the bill serial key passed to every BillingBLL call. Header fields always come
    ''' from the first returned row, and every row becomes one line of the item table. If no rows
    ''' come back, nothing is rendered and the print count is not raised.
    ''' </summary>
    Private Sub SettledPrintBill(billslno As String)
        Try

            ' Clears the page title on every call, even when the bill turns out to have no rows.
            spTitle.InnerText = ""
            Dim billObj As New BillingBLL
            Dim ds As New DataTable
            Dim fileData As String = ""


            Dim MAppPath As String
            ' The template is read from the Html folder under the application root, so
            ' SettledBillPage.htm must be deployed there; a missing file throws and is only
            ' logged.
            MAppPath = Server.MapPath("~") & "\Html\"
            Dim MDFile As String = MAppPath & "SettledBillPage.htm"
            Dim fi As New System.IO.FileInfo(MDFile)
            Dim fs = fi.OpenText
            ' The whole template is HTML-decoded before any substitution, so placeholders stored
            ' entity-encoded in the file still match the literal bracketed keys below. Inserted
            ' values are encoded one by one afterwards.
            fileData = Server.HtmlDecode(fs.ReadToEnd())
            fs.Close()

            _genFun.HospitalInformation(fileData)

            Dim dtpatient As New DataTable
            Dim slno As Integer = 0
            Dim NetAmount As Double = 0
            ' Returns one row per billed item, and each row repeats the bill-level columns
            ' (patient, totals, bill mode) used from row 0 below.
            dtpatient = billObj.BL_BilledDetails(billslno, "")
            Dim strItems As New StringBuilder
            strItems.Append("")
            Dim ProcedureAdded As Boolean = False

            If dtpatient.Rows.Count > 0 Then


                ' A registered patient has a PT_NO. The BL_Patientinfo lookup only gates the
                ' substitution: all values still come from dtpatient. If that lookup returns no
                ' rows, the patient placeholders stay in the output unreplaced.
                If dtpatient.Rows(0).Item("PT_NO").ToString() <> "" Then
                    Dim dtPatientInfo As DataTable = billObj.BL_Patientinfo(dtpatient.Rows(0).Item("PT_NO"))
                    If dtPatientInfo.Rows.Count > 0 Then
                        fileData = fileData.Replace("[Patient Id]", Server.HtmlEncode(dtpatient.Rows(0).Item("PT_NO").ToString()))
                        ' Builds the display name from the salutation with its dots removed, plus
                        ' ". " and the name, then applies proper case. For example "MR." and "JOHN
                        ' SMITH" become "Mr. John Smith".
                        fileData = fileData.Replace("[PatientName]", Server.HtmlEncode(StrConv((dtpatient.Rows(0).Item("SAC_ALIAS").ToString().Replace(".", "") & ". ") & dtpatient.Rows(0).Item("PTC_NAME"), VbStrConv.ProperCase)))
                        ' Age and the GetGender result are inserted without HtmlEncode, unlike the
                        ' other patient fields.
                        fileData = fileData.Replace("[Age]", dtpatient.Rows(0).Item("PTN_YEARAGE").ToString() & " Y / " & GetGender(dtpatient.Rows(0).Item("PTC_SEX")))
                        If dtpatient.Rows(0).Item("BMC_LOADD1").ToString() <> "" And dtpatient.Rows(0).Item("BMC_LOADD2").ToString() <> "" Then
                            fileData = fileData.Replace("[Address]", Server.HtmlEncode(dtpatient.Rows(0).Item("BMC_LOADD1").ToString() & "," & dtpatient.Rows(0).Item("BMC_LOADD2").ToString()))
                        Else
                            fileData = fileData.Replace("[Address]", Server.HtmlEncode(dtpatient.Rows(0).Item("BMC_LOADD1").ToString()))
                        End If

                        fileData = fileData.Replace("[contactno]", Server.HtmlEncode(dtpatient.Rows(0).Item("BMC_MOBILENO").ToString()))
                        fileData = fileData.Replace("[Ptype]", Server.HtmlEncode(dtpatient.Rows(0).Item("PTC_DESC").ToString()))
                        ' The email placeholder is always blanked.
                        fileData = fileData.Replace("[email]", "")
                    End If


                Else
                    ' Walk-in bill with no PT_NO: the patient id is blanked and the remaining
                    ' fields are filled from the bill row the same way as for registered patients.
                    fileData = fileData.Replace("[Patient Id]", "")
                    fileData = fileData.Replace("[PatientName]", Server.HtmlEncode(StrConv((dtpatient.Rows(0).Item("SAC_ALIAS").ToString().Replace(".", "") & ". " & dtpatient.Rows(0).Item("PTC_NAME").ToString()), VbStrConv.ProperCase)))
                    fileData = fileData.Replace("[Age]", dtpatient.Rows(0).Item("PTN_YEARAGE").ToString() & " Y / " & GetGender(dtpatient.Rows(0).Item("PTC_SEX")))
                    If dtpatient.Rows(0).Item("BMC_LOADD1").ToString() <> "" And dtpatient.Rows(0).Item("BMC_LOADD2").ToString() <> "" Then
                        fileData = fileData.Replace("[Address]", Server.HtmlEncode(dtpatient.Rows(0).Item("BMC_LOADD1").ToString() & "," & dtpatient.Rows(0).Item("BMC_LOADD2").ToString()))
                    Else
                        fileData = fileData.Replace("[Address]", Server.HtmlEncode(dtpatient.Rows(0).Item("BMC_LOADD1").ToString()))
                    End If

                    fileData = fileData.Replace("[contactno]", Server.HtmlEncode(dtpatient.Rows(0).Item("BMC_MOBILENO").ToString()))
                    fileData = fileData.Replace("[Ptype]", Server.HtmlEncode(dtpatient.Rows(0).Item("PTC_DESC").ToString()))
                    fileData = fileData.Replace("[email]", "")

                End If

                ' This second BillingBLL instance only serves the print-count read used for the
                ' duplicate mark.
                Dim BillBLL As New BillingBLL

                fileData = fileData.Replace("[Bill No]", Server.HtmlEncode(dtpatient.Rows(0).Item("BM_NO").ToString()))
                fileData = fileData.Replace("[Bill Date]", Server.HtmlEncode(dtpatient.Rows(0).Item("BMD_DATE").ToString()))
                fileData = fileData.Replace("[doctor]", Server.HtmlEncode(dtpatient.Rows(0).Item("DOC_NAME").ToString()))
                fileData = fileData.Replace("[department]", Server.HtmlEncode(dtpatient.Rows(0).Item("DPC_DESC").ToString()))

                ' When there is no bed number, both the placeholder and its "Bed No :" label are
                ' removed so no dangling label prints.
                If dtpatient.Rows(0).Item("BDC_NO").ToString() <> "" Then
                    fileData = fileData.Replace("[bed]", Server.HtmlEncode(dtpatient.Rows(0).Item("BDC_NO").ToString()))
                Else
                    fileData = fileData.Replace("[bed]", "")
                    fileData = fileData.Replace("Bed No :", "")
                End If


                ' The same rule applies to the ward: an empty NSC_DESC removes the "Ward No :"
                ' label along with the placeholder.
                If dtpatient.Rows(0).Item("NSC_DESC").ToString() <> "" Then
                    fileData = fileData.Replace("[Ward]", Server.HtmlEncode(dtpatient.Rows(0).Item("NSC_DESC").ToString()))
                Else
                    fileData = fileData.Replace("[Ward]", "")
                    fileData = fileData.Replace("Ward No :", "")
                End If

                Dim dsRights As New DataTable
                Dim objmenu As New MenuBLL
                Dim blAllowOriginalBillPrint As Boolean = False
                ' blAllowOriginalBillPrint becomes True when the user's BL/S menu rights include
                ' ALLOW_ORIGINAL_BILL_PRINT. Those users never get the "Duplicate Bill" mark.
                dsRights = objmenu.GetUserMenuData(Session("HoCode"), Session("UserCode"), Session("UserName"), "BL", "S", "")
                ' Scans every rights row rather than stopping at the first match, so a duplicated
                ' right is harmless.
                If dsRights.Rows.Count > 0 Then
                    For I = 0 To dsRights.Rows.Count - 1
                        If dsRights.Rows(I).Item("CMENU_UNIQUEID").ToString() = "ALLOW_ORIGINAL_BILL_PRINT" Then
                            blAllowOriginalBillPrint = True
                        End If
                    Next
                End If
                Dim printCount As Integer
                ' The count is read before this print is recorded (the increment happens after
                ' rendering). The mark therefore reflects earlier prints: stored counts 0 and 1
                ' print clean, and 2 or more print "Duplicate Bill" unless the user holds the
                ' right.
                printCount = BillBLL.GetPrintCount(billslno)
                Dim Reprint As String = ""
                If printCount > 1 Then
                    If blAllowOriginalBillPrint = False Then
                        fileData = fileData.Replace("[DuplicateBill]", "Duplicate Bill")
                    Else
                        fileData = fileData.Replace("[DuplicateBill]", "")
                    End If

                Else
                    fileData = fileData.Replace("[DuplicateBill]", "")
                End If

                Dim billMode As String = dtpatient.Rows(0).Item("BMC_CACR").ToString()
                Select Case billMode
                    Case "O"
                        fileData = fileData.Replace("[Billtype]", "OP CREDIT BILL")
                    Case "C"
                        fileData = fileData.Replace("[Billtype]", "CASH BILL")
                    Case "R"
                        fileData = fileData.Replace("[Billtype]", "CREDIT BILL")
                    Case "M"
                        fileData = fileData.Replace("[Billtype]", "COMPLIMENTARY BILL")
                    Case "I"
                        fileData = fileData.Replace("[Billtype]", "IP CREDIT BILL")
                End Select
                ' For inpatient bills this repeats the bed substitution, which finds nothing if
                ' [bed] was already replaced above. For any other bill it strips " Bed No :" with
                ' its leading space. That label is still present only when BDC_NO was non-empty.
                If dtpatient.Rows(0).Item("BMC_IPOP").ToString() = "I" Then
                    fileData = fileData.Replace("[bed]", Server.HtmlEncode(dtpatient.Rows(0).Item("BDC_NO").ToString()))
                Else
                    fileData = fileData.Replace(" Bed No :", "")
                End If
                ' Table header: Description spans two columns, so every body row below also uses
                ' colspan='2' to keep the seven-cell layout aligned.
                strItems.AppendLine("        <table id='tblproList' style='width:100%;'>")
                strItems.AppendLine("    <thead>")
                strItems.AppendLine("      <tr style='background-color :#4FCDFF ;height:20px;' >")
                strItems.AppendLine("        <th align='left' style='width:2px;color:white;padding-top: .5em; padding-bottom: .5em;'>Sl#</th>")
                strItems.AppendLine("        <th   style='width:30%;color:white;padding-top: 1px; padding-bottom: 2px;text-align:left;padding-left:1.5em' colspan='2'>Description</th>")
                strItems.AppendLine("        <th align='right' style='width:2px;color:white;;padding-top: .5em; padding-bottom: .5em;'>Qty</th>")
                strItems.AppendLine("        <th align='right' style='width:3px;color:white;;padding-top: .5em; padding-bottom: .5em;'>Unit Price</th>")
                strItems.AppendLine("        <th  align='right' style='width:3px;color:white;;padding-top: .5em; padding-bottom: .5em;'>Discount</th>")
                strItems.AppendLine("        <th  align='right' style='width:3px;color:white;;padding-top: .5em; padding-bottom: .5em;'>Net Amount</th>")
                strItems.AppendLine("      </tr>")
                strItems.AppendLine("     </thead>")

                strItems.AppendLine("     <tbody >")
                ' Procedureiteration becomes True after the first package item row is written, and
                ' it stops the package heading from repeating. pkgiteration becomes True once the
                ' "Other Procedures" heading is written, and it switches later rows to priced
                ' output.
                Dim Procedureiteration As Boolean = False
                Dim pkgiteration As Boolean = False
                ' Select() with no filter returns every row, so rows are rendered in the order the
                ' DataTable returns them. The package grouping below depends on that order.
                For Each dtrow As DataRow In dtpatient.Select

                    ' A row without a package code is an ordinary item. It is always printed with
                    ' its rate, discount and net amount, and it shares the running serial number.
                    If IsDBNull(dtrow.Item("pk_code")) = True Or dtrow.Item("pk_code") Is Nothing Then


                        slno = slno + 1
                        strItems.AppendLine("<tr>")
                        strItems.AppendLine("<td style='width:2px;text-align:left;padding-top: .5em; padding-bottom: .5em;'>" & slno & "</td>")
                        strItems.AppendLine("<td   style='width:30%;padding-top: 1px; padding-bottom: 2px;text-align:left;padding-left:1.5em' colspan='2'>" & Server.HtmlEncode(dtrow.Item("Procedure").ToString()) & "</td>")
                        strItems.AppendLine("<td style='width:2px;text-align:right;padding-top: .5em; padding-bottom: .5em;'>" & dtrow.Item("Units") & "</td>")
                        strItems.AppendLine("<td style='width:3px;text-align:right;padding-top: .5em; padding-bottom: .5em;'>" & FormatNumber(dtrow.Item("Rate"), decimalCount, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault) & "</td>")
                        strItems.AppendLine("<td style='width:3px;text-align:right;padding-top: .5em; padding-bottom: .5em;'>" & FormatNumber(dtrow.Item("DiscAmt"), decimalCount, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault) & "</td>")
                        strItems.AppendLine("<td style='width:3px;text-align:right;padding-top: .5em; padding-bottom: .5em;'>" & FormatNumber(dtrow.Item("NetAmt"), decimalCount, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault) & "</td>")
                        strItems.AppendLine("</tr>")


                    Else


                        ' The first package row writes a bold heading with the package
                        ' description. It carries the package-level discount and net amount, while
                        ' the Qty and Unit Price cells stay empty.
                        If Procedureiteration = False Then

                            strItems.AppendLine("<tr>")
                            strItems.AppendLine("<td style='width:2px;text-align:left;padding-top: .5em; padding-bottom: .5em;'></td>")
                            strItems.AppendLine("<td style='width:30%;padding-top: 1px; padding-bottom: 2px;text-align:left;padding-left:1.5em' colspan='2'><b>" & Server.HtmlEncode(IIf(IsDBNull(dtrow.Item("PKC_DESC")) = True, "", dtrow.Item("PKC_DESC")).ToString()) & "</b></td>")
                            strItems.AppendLine("<td style='width:2px;text-align:left;padding-top: .5em; padding-bottom: .5em;'></td>")
                            strItems.AppendLine("<td style='width:2px;text-align:left;padding-top: .5em; padding-bottom: .5em;'></td>")
                            strItems.AppendLine("<td style='width:3px;text-align:right;padding-top: .5em; padding-bottom: .5em;'>" & FormatNumber(dtrow.Item("detltotDisAmt"), decimalCount, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault) & "</td>")
                            strItems.AppendLine("<td style='width:3px;text-align:right;padding-top: .5em; padding-bottom: .5em;'>" & FormatNumber(dtrow.Item("detlNetamt"), decimalCount, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault) & "</td>")
                            strItems.AppendLine("</tr>")
                        End If
                        ' This checks PKCODE, a column separate from pk_code. After package items
                        ' have started, the first row whose PKCODE is null opens an "Other
                        ' Procedures" group. Numbering restarts at 1 here, and the row itself is
                        ' printed with prices.
                        If Procedureiteration = True And ProcedureAdded = False And IsDBNull(dtrow.Item("PKCODE")) = True Then
                            slno = 0
                            strItems.AppendLine("<tr>")
                            strItems.AppendLine("<td style='width:2px;text-align:left;padding-top: .5em; padding-bottom: .5em;'></td>")
                            strItems.AppendLine("<td style='width:30%;padding-top: 1px; padding-bottom: 2px;text-align:left;padding-left:1.5em' colspan='2'><b>Other Procedures</b></td>")
                            strItems.AppendLine("<td style='width:2px;text-align:left;padding-top: .5em; padding-bottom: .5em;'></td>")
                            strItems.AppendLine("<td style='width:2px;text-align:left;padding-top: .5em; padding-bottom: .5em;'></td>")
                            strItems.AppendLine("<td style='width:3px;text-align:right;padding-top: .5em; padding-bottom: .5em;'></td>")
                            strItems.AppendLine("<td style='width:3px;text-align:right;padding-top: .5em; padding-bottom: .5em;'></td>")
                            strItems.AppendLine("</tr>")

                            slno = slno + 1
                            strItems.AppendLine("<tr>")
                            strItems.AppendLine("<td style='width:2px;text-align:left;padding-top: .5em; padding-bottom: .5em;'>" & slno & "</td>")
                            strItems.AppendLine("<td   style='width:30%;padding-top: 1px; padding-bottom: 2px;text-align:left;padding-left:1.5em' colspan='2'>" & Server.HtmlEncode(dtrow.Item("Procedure").ToString()) & "</td>")
                            strItems.AppendLine("<td style='width:2px;text-align:right;padding-top: .5em; padding-bottom: .5em;'>" & dtrow.Item("Units") & "</td>")
                            strItems.AppendLine("<td style='width:3px;text-align:right;padding-top: .5em; padding-bottom: .5em;'>" & FormatNumber(dtrow.Item("Rate"), decimalCount, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault) & "</td>")
                            strItems.AppendLine("<td style='width:3px;text-align:right;padding-top: .5em; padding-bottom: .5em;'>" & FormatNumber(dtrow.Item("DiscAmt"), decimalCount, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault) & "</td>")
                            strItems.AppendLine("<td style='width:3px;text-align:right;padding-top: .5em; padding-bottom: .5em;'>" & FormatNumber(dtrow.Item("NetAmt"), decimalCount, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault) & "</td>")
                            strItems.AppendLine("</tr>")
                            ' ProcedureAdded keeps the "Other Procedures" heading to a single
                            ' occurrence per bill.
                            ProcedureAdded = True
                            pkgiteration = True
                        Else

                            ' Rows after the "Other Procedures" heading are printed in full with
                            ' their own prices.
                            If pkgiteration = True Then
                                slno = slno + 1
                                strItems.AppendLine("<tr>")
                                strItems.AppendLine("<td style='width:2px;text-align:left;padding-top: .5em; padding-bottom: .5em;'>" & slno & "</td>")
                                strItems.AppendLine("<td   style='width:30%;padding-top: 1px; padding-bottom: 2px;text-align:left;padding-left:1.5em' colspan='2'>" & Server.HtmlEncode(dtrow.Item("Procedure").ToString()) & "</td>")
                                strItems.AppendLine("<td style='width:2px;text-align:right;padding-top: .5em; padding-bottom: .5em;'>" & dtrow.Item("Units") & "</td>")
                                strItems.AppendLine("<td style='width:3px;text-align:right;padding-top: .5em; padding-bottom: .5em;'>" & FormatNumber(dtrow.Item("Rate"), decimalCount, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault) & "</td>")
                                strItems.AppendLine("<td style='width:3px;text-align:right;padding-top: .5em; padding-bottom: .5em;'>" & FormatNumber(dtrow.Item("DiscAmt"), decimalCount, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault) & "</td>")
                                strItems.AppendLine("<td style='width:3px;text-align:right;padding-top: .5em; padding-bottom: .5em;'>" & FormatNumber(dtrow.Item("NetAmt"), decimalCount, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault) & "</td>")
                                strItems.AppendLine("</tr>")
                            Else
                                ' Items inside the package are listed with serial number and
                                ' quantity but blank price cells, because their amounts are
                                ' already shown on the package heading. Trace: package rows A and
                                ' B print as heading, 1 A, 2 B; a later row with null PKCODE
                                ' prints "Other Procedures", then 1 with prices.
                                slno = slno + 1
                                strItems.AppendLine("<tr>")
                                strItems.AppendLine("<td style='width:2px;text-align:left;padding-top: .5em; padding-bottom: .5em;'>" & slno & "</td>")
                                strItems.AppendLine("<td style='width:30%;padding-top: 1px; padding-bottom: 2px;text-align:left;padding-left:1.5em' colspan='2'>" & Server.HtmlEncode(dtrow.Item("Procedure").ToString()) & "</td>")
                                strItems.AppendLine("<td style='width:2px;text-align:right;padding-top: .5em; padding-bottom: .5em;'>" & dtrow.Item("Units") & "</td>")
                                strItems.AppendLine("<td style='width:3px;text-align:right;padding-top: .5em; padding-bottom: .5em;'></td>")
                                strItems.AppendLine("<td style='width:3px;text-align:right;padding-top: .5em; padding-bottom: .5em;'></td>")
                                strItems.AppendLine("<td style='width:3px;text-align:right;padding-top: .5em; padding-bottom: .5em;'></td>")
                                strItems.AppendLine("</tr>")
                                Procedureiteration = True
                            End If
                        End If

                    End If
                Next

                strItems.AppendLine("        </tbody></table>")

                ' The finished item table replaces the [item List] placeholder as one block, so
                ' the template controls where the table appears.
                fileData = fileData.Replace("[item List]", strItems.ToString())
                ' The bill-level amounts are converted from their string form. A null or empty
                ' value makes Convert throw, and the catch below logs it without rendering
                ' anything.
                fileData = fileData.Replace("[Net Amount]", FormatNumber(Convert.ToDouble(dtpatient.Rows(0).Item("BMN_NETAMT").ToString()), decimalCount, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault))

                Dim grosAmount As String = ""
                If dtpatient.Rows(0).Item("BMC_CACR").ToString() = "C" Then
                    grosAmount = dtpatient.Rows(0).Item("NetAmt").ToString()
                ElseIf dtpatient.Rows(0).Item("BMC_CACR").ToString() = "R" Then
                    grosAmount = "0.00"
                ElseIf dtpatient.Rows(0).Item("BMC_CACR").ToString() = "M" Then
                    grosAmount = "0.00"
                ElseIf dtpatient.Rows(0).Item("BMC_CACR").ToString() = "I" Then
                    grosAmount = "0.00"
                ElseIf dtpatient.Rows(0).Item("BMC_CACR").ToString() = "O" Then
                    grosAmount = FormatNumber(Convert.ToDouble(dtpatient.Rows(0).Item("NetAmt").ToString()), decimalCount, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault)
                End If

                Dim rpnPayable As Decimal = 0
                Dim copayment As Decimal = 0
                Dim advAmt As Decimal = 0
                Dim Totdeductamt As Decimal = 0
                Dim NonInsAmt As Decimal = 0
                Dim TotalPayableAmount As String = dtpatient.Rows(0).Item("RPN_PTPAYABLE").ToString()
                rpnPayable = Convert.ToDecimal(dtpatient.Rows(0).Item("RPN_PTPAYABLE").ToString())
                copayment = Convert.ToDecimal(dtpatient.Rows(0).Item("RPN_TOTCOPAYMENT").ToString())
                advAmt = Convert.ToDecimal(dtpatient.Rows(0).Item("BMN_ADVAMOUNT").ToString())
                Totdeductamt = Convert.ToDecimal(dtpatient.Rows(0).Item("BMN_TOTDEDUCT").ToString())
                ' The non-insured amount is patient payable plus advance, minus copayment and
                ' deductions, and it is floored at zero. For example, 500 + 100 − (200 + 50) gives
                ' 350, while a copayment of 700 gives −350, which prints as 0.
                NonInsAmt = (rpnPayable + advAmt) - (copayment + Totdeductamt)
                If NonInsAmt <= 0 Then
                    fileData = fileData.Replace("[noninsamt]", FormatNumber(0, decimalCount, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault))
                Else
                    fileData = fileData.Replace("[noninsamt]", FormatNumber(NonInsAmt, decimalCount, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault))

                End If

                fileData = fileData.Replace("[gross]", FormatNumber(Convert.ToDouble(dtpatient.Rows(0).Item("BMN_GROAMT").ToString()), decimalCount, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault))
                fileData = fileData.Replace("[discount]", FormatNumber(Convert.ToDouble(dtpatient.Rows(0).Item("BMN_DISAMT").ToString()), decimalCount, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault))
                fileData = fileData.Replace("[Adavnce Amount]", FormatNumber(Convert.ToDouble(dtpatient.Rows(0).Item("BMN_ADVAMOUNT").ToString()), decimalCount, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault))
                fileData = fileData.Replace("[Payable Amount]", FormatNumber(Convert.ToDouble(dtpatient.Rows(0).Item("RPN_PTPAYABLE").ToString()), decimalCount, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault))
                Dim pendingamt As Decimal = 0
                ' Settled and pending amounts are shown only for OP credit bills. Pending is the
                ' payable amount minus the settled amount arnamount, floored at zero: payable 1000
                ' with 400 settled gives 600, and with 1200 settled gives 0.
                If dtpatient.Rows(0).Item("BMC_CACR").ToString() = "O" Then
                    fileData = fileData.Replace("[Settled Amount]", FormatNumber(Convert.ToDecimal(dtpatient.Rows(0).Item("arnamount").ToString()), decimalCount, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault))
                    If Convert.ToDouble(dtpatient.Rows(0).Item("RPN_PTPAYABLE").ToString()) < Convert.ToDouble(dtpatient.Rows(0).Item("arnamount").ToString()) Then
                        pendingamt = FormatNumber(0, decimalCount, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault)
                    Else
                        pendingamt = Convert.ToDouble(dtpatient.Rows(0).Item("RPN_PTPAYABLE").ToString()) - Convert.ToDouble(dtpatient.Rows(0).Item("arnamount").ToString())
                    End If

                    fileData = fileData.Replace("[Pending Amount]", FormatNumber(pendingamt, decimalCount, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault))

                Else
                    ' The labels are removed before the placeholders. Removing "Settled Amount"
                    ' first turns "[Settled Amount]" into "[]", which is why "[]" is then stripped
                    ' as well. The same happens for Pending Amount.
                    fileData = fileData.Replace("Settled Amount", "")
                    fileData = fileData.Replace("[Settled Amount]", "")
                    fileData = fileData.Replace("[]", "")
                    fileData = fileData.Replace("Pending Amount", "")
                    fileData = fileData.Replace("[Pending Amount]", "")
                    fileData = fileData.Replace("[]", "")
                End If

                ' The print time uses the server clock in a day/month/year format with a 12-hour
                ' clock and AM/PM.
                fileData = fileData.Replace("[PrintDate]", DateTime.Now.ToString("dd/MM/yyyy hh:mm:ss tt"))
                ' Session values are read with ToString. A missing OutletCode or UserName session
                ' entry throws before the page is rendered, and the error is only logged.
                fileData = fileData.Replace("[Outlet]", Server.HtmlEncode(Session("OutletCode").ToString()))
                fileData = fileData.Replace("[UserName]", Server.HtmlEncode(Session("UserName").ToString()))
                fileData = fileData.Replace("[Claim Amount]", FormatNumber(Convert.ToDouble(dtpatient.Rows(0).Item("BMN_CREDIT").ToString()), decimalCount, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault))

                ' The outlet lookup for hdoucode runs on every call. Its result is used only when
                ' the request's Cmodule parameter is not "NS"; "NS" requests print the session
                ' outlet code as the counter.
                Dim counter As String = billObj.GetOutlet(hdoucode.Value)
                If Request("Cmodule") = "NS" Then
                    fileData = fileData.Replace("[Counter]", Server.HtmlEncode(Session("OutletCode").ToString()))
                Else
                    fileData = fileData.Replace("[Counter]", Server.HtmlEncode(counter.ToString()))
                End If


                Dim amount As String = "0.00"


                If dtpatient.Rows(0).Item("BMC_CACR").ToString() = "O" Then

                    amount = FormatNumber(Convert.ToDecimal(dtpatient.Rows(0).Item("arnamount").ToString()), decimalCount, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault)
                Else
                    amount = dtpatient.Rows(0).Item("RPN_PTPAYABLE").ToString()
                End If

                ' The amount in words is always based on the patient payable amount, whatever the
                ' bill mode.
                Dim Words As String = NumberToWords(dtpatient.Rows(0).Item("RPN_PTPAYABLE").ToString())
                fileData = fileData.Replace("[rupees]", Words)
                Dim objSS As New PharmacyStoreBLL
                Dim dtcurrency As New DataTable
                dtcurrency = objSS.GetCurrency()
                If dtcurrency.Rows.Count > 0 Then
                    ' This replaces every "Rupees" anywhere in the page, including text produced
                    ' by NumberToWords and the template's own labels, with the first currency
                    ' row's name. It therefore has to run after the [rupees] substitution above.
                    fileData = fileData.Replace("Rupees", Server.HtmlEncode(dtcurrency.Rows(0).Item("currancy").ToString()))
                End If

                ' The credit amount in words is written only when BMN_CREDIT is positive; for zero
                ' or negative credit the placeholder is blanked.
                If Convert.ToDecimal(dtpatient.Rows(0).Item("BMN_CREDIT")) > 0 Then
                    Dim Wordsc As String = NumberToWords(dtpatient.Rows(0).Item("BMN_CREDIT").ToString())
                    fileData = fileData.Replace("[Crupees]", Wordsc)
                Else
                    fileData = fileData.Replace("[Crupees]", "")
                End If

                ' The page output is set only here. Any exception earlier in the method leaves the
                ' print area as it was.
                PrintAreaDiv.InnerHtml = fileData


                ' The count is re-read and incremented only after the markup has been assigned.
                ' The next print of this bill will therefore see the higher count, and if this
                ' update fails the bill is still shown but the count stays unchanged.
                printCount = billObj.GetPrintCount(billslno)
                billObj.UpdateBillForPrint(billslno, printCount + 1)



            End If

        Catch ex As Exception

            ' The log entry records the method name, the exception message and the requested URL.
            ' The exception is not rethrown, so the caller gets no sign of failure.
            _genFun.AddToLogFile("Method : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl, ex)

        End Try


    End Sub

End Class
