' Renders one bill as a PDF in the HTTP response. An HTML template is read from disk, and its
' bracketed placeholders are filled from the billed-details table and several lookups. An item
' table is built from the template's own column layout, and the finished HTML is passed to
' PDFGenerator. All work runs through one content string, and String.Replace changes every
' occurrence of a key, so once a placeholder is filled a later Replace on that key finds nothing.
' With RefundNewBillPrint set, quantities and totals are reduced by refund records, and after
' output the bill's print count is raised.
Option Strict Off
Imports System.Web
Imports System.Web.UI.WebControls
Imports System.Data
Imports System.IO
Imports System.Web.UI
Imports Cylaza.Mediware.CAS.Domain
Imports Cylaza.Mediware.CAS.Core
Imports System.Text
Imports System.IO.StringWriter
Imports System.Math
Imports System.Web.Security
Imports System.Collections.Generic
Imports System.Web.HttpServerUtility
Imports System.Web.HttpContext
Imports System.Web.Caching
Imports Cylaza.Mediware.PdfGenerator

Partial Class Billing_PrintBill
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' billslno is passed to every BillingBLL call that reads this bill. Row 0 of the
    ''' billed-details table supplies the header fields, and every row in it becomes one item line.
    ''' Nothing is returned. Output goes straight to Response, and the outer Catch logs and swallows
    ''' any exception. With Option Strict Off, amounts held in String variables are converted
    ''' implicitly wherever the code adds, subtracts or compares them with numbers.
    ''' </summary>
    Private Sub PrintBill(ByVal billslno As String, Optional ByVal RefundNewBillPrint As Boolean = False)
        Dim dtSearchBillDate As New DataTable
        Dim dt As DataTable
        Dim content As String = ""
        Dim bmi As New BillingBLL()
        Dim dtPatientInfo As New DataTable
        Dim dtData As DataTable
        Dim I As Integer
        ' Grand total of net amount plus tax plus cess. It is held as a Double and assigned from a
        ' FormatNumber string near the end, which Option Strict Off converts back into a number.
        Dim AccumBillAmount As Double
        Dim NoOfItems As Integer = 0
        ' blOtherProcitems and AlreadyOtherSection are set together right after the "Other
        ' Procedures" heading row is written. Because that heading is written only while
        ' blOtherProcitems is False, it appears at most once per bill.
        Dim blOtherProcitems As Boolean = False
        Dim AlreadyOtherSection As Boolean = False
        Dim PrintOtherProcedureSection As Boolean = False
        Dim stritems As System.Text.StringBuilder
        Dim strCurrancy As String = ""
        Dim strCoinNotation As String = ""
        Dim strPANCard As String = ""
        Dim strRefnumber As String = ""
        Dim objRegBll As New RegistrationBLL()
        Dim duplicateItemExists As Boolean = False
        Dim fr As StreamReader
        Dim PrintTable As PrintTable
        Dim PrintTableList As PrintTableList
        PrintTableList = New PrintTableList
        PrintTable = New PrintTable
        ' Running serial number printed in the Sl# column. It is set back to 0 just before the
        ' "Other Procedures" heading, so the rows under that heading are numbered again from 1.
        Dim SL_NO As Integer = 0
        stritems = New StringBuilder()
        stritems.Append("")

        ' Per-bill sums of the two tax split amounts (Bdn_Taxsplit1 and Bdn_Taxsplit2), each net
        ' of any refunded split. They feed both the CGSTAmt and SGSTAmt footer cells and the
        ' [cgsttot] and [sgsttot] placeholders.
        Dim totcgst, totsgst As Decimal
        totcgst = 0
        totsgst = 0
        Try
            spTitle.InnerText = "Print Preview"

            ' The template comes from the Html folder under the application root. If BillPage.htm
            ' is missing, OpenText throws, the outer Catch logs the exception, and no PDF is
            ' written.
            Dim dirInfo As String = Server.MapPath("~") & "\Html\"

            Dim file As New IO.FileInfo(dirInfo & "BillPage.htm")
            fr = file.OpenText()
            ' The whole template is HTML-decoded before any search. The uppercase marker, the
            ' payment-split marker and all bracketed placeholders below are therefore matched
            ' against decoded text.
            content = Server.HtmlDecode(fr.ReadToEnd())
            fr.Close()
            ' The decoded template is passed to HospitalInformation before any bill data is read
            ' or any placeholder is replaced.
            _genFun.HospitalInformation(content, "")

            ' One row per billed item, with the bill-level columns repeated on each row. Row 0 is
            ' read for the header, and the loop further down walks every row.
            dt = bmi.BL_BilledDetails(billslno, "")
            ' The column layout for generated tables is read from the template itself. The item
            ' table later asks this list for the entry keyed "[item List]", so the visible
            ' columns, titles and styles are defined by the template, not by this code.
            PrintTableList = _genFun.GetPrintTable(content) 'PrintTable Settings

            'Taking multi hospital info 
            Dim oItem As Criteria = New Criteria()
            oItem.Clear()
            ' Looks up the hospital configuration row for the session's HoCode. It is used twice:
            ' for the GST flag here and for the hospital registration number further down.
            oItem.Add("MH_Code", "=", Session("HoCode"), " ")
            Dim mul As MultiHospitalBLL = New MultiHospitalBLL()
            Dim dtCon As DataTable = mul.RetrieveAsDt(oItem)
            ' GSTYN stays "N" unless a configuration row is found. So any later branch that
            ' requires GSTYN <> "N" is reached only when dtCon has at least one row.
            Dim GSTYN As String = "N"
            If dtCon.Rows.Count <> 0 Then
                GSTYN = dtCon.Rows(0).Item("MHC_GST").ToString()
            End If

            Dim DtCurrancy As DataTable
            Dim objOPBill As New OPBillBLL
            DtCurrancy = objOPBill.GetCurrencyAsDt
            ' Only the first currency row is used. Both strings stay empty when the table has no
            ' rows. strCurrancy later replaces the word "Rupees" in the template, and both values
            ' are passed to NumberToWords.
            If DtCurrancy.Rows.Count > 0 Then
                strCurrancy = DtCurrancy.Rows(0).Item("CURRANCY") & ""
                strCoinNotation = DtCurrancy.Rows(0).Item("COINNOTATION") & ""
            End If

            Dim blupper As Boolean = False

            ' When the template contains this marker comment, names and descriptions are
            ' upper-cased throughout; otherwise they are converted with ProperCase. The
            ' payment-mode label and all the name, address, doctor, ward and customer fields check
            ' the same flag.
            If content.Contains("<!--[Uppercase=Y]-->") Then
                blupper = True
            End If

            ' Everything that fills the template, writes the PDF and bumps the print count is
            ' inside this check. A bill with no detail rows produces no output at all and its
            ' print count is not changed.
            If dt.Rows.Count > 0 Then
                'Assign Items to page content 
                If dt.Rows(0).Item("PT_NO").ToString() <> "" Then
                    ' A bill linked to a registered patient is confirmed through the patient-info
                    ' lookup. The patient fields themselves are still taken from the
                    ' billed-details row, not from dtData.
                    dtData = bmi.BL_Patientinfo(dt.Rows(0).Item("PT_NO"), "", False, "")
                    If dtData.Rows.Count > 0 Then
                        ' These replacements run only when the patient lookup returned rows. With
                        ' no rows, [Patient Id], [PatientName], [Age], [Address], [contactno],
                        ' [Ptype] and [email] stay in the output as literal text.
                        content = content.Replace("[Patient Id]", dt.Rows(0).Item("PT_NO"))

                        If blupper Then
                            ' The salutation alias has its dots removed, then ". " and the name
                            ' are appended. For example, an alias of "Mr." followed by a name
                            ' gives "MR. " plus the name in upper case, or "Mr. " plus the name in
                            ' proper case.
                            content = content.Replace("[PatientName]", StrConv((dt.Rows(0).Item("SAC_ALIAS").ToString().Replace(".", "") & ". " & dt.Rows(0).Item("PTC_NAME")), VbStrConv.Uppercase))
                        Else
                            content = content.Replace("[PatientName]", StrConv((dt.Rows(0).Item("SAC_ALIAS").ToString().Replace(".", "") & ". " & dt.Rows(0).Item("PTC_NAME")), VbStrConv.ProperCase))
                        End If


                        Dim AgeType As String = ""
                        ' The first positive unit wins, checked in order years, months, days. For
                        ' example, year 0, month 5, day 12 gives "5 M". When all three are zero or
                        ' blank, the year text is still used, giving "0 Y" or " Y".
                        If Val(dt.Rows(0).Item("PTN_YEARAGE").ToString()) > 0 Then
                            AgeType = dt.Rows(0).Item("PTN_YEARAGE").ToString() & " Y"
                        ElseIf Val(dt.Rows(0).Item("PTN_MONTHAGE").ToString()) > 0 Then
                            AgeType = dt.Rows(0).Item("PTN_MONTHAGE").ToString() & " M"
                        ElseIf Val(dt.Rows(0).Item("PTN_DAYAGE").ToString()) > 0 Then
                            AgeType = dt.Rows(0).Item("PTN_DAYAGE").ToString() & " D"
                        Else
                            AgeType = dt.Rows(0).Item("PTN_YEARAGE").ToString() & " Y"
                        End If

                        ' Age and sex share one placeholder, for example "5 M / " followed by
                        ' whatever GetGender returns for PTC_SEX.
                        content = content.Replace("[Age]", AgeType & " / " & GetGender(dt.Rows(0).Item("PTC_SEX")))

                        If blupper Then
                            If dt.Rows(0).Item("BMC_LOADD1").ToString() <> "" And dt.Rows(0).Item("BMC_LOADD2").ToString() <> "" Then
                                content = content.Replace("[Address]", StrConv(dt.Rows(0).Item("BMC_LOADD1").ToString() & "," & dt.Rows(0).Item("BMC_LOADD2").ToString(), VbStrConv.Uppercase))
                            Else
                                content = content.Replace("[Address]", StrConv(dt.Rows(0).Item("BMC_LOADD1").ToString(), VbStrConv.Uppercase))
                            End If
                        Else
                            If dt.Rows(0).Item("BMC_LOADD1").ToString() <> "" And dt.Rows(0).Item("BMC_LOADD2").ToString() <> "" Then
                                content = content.Replace("[Address]", dt.Rows(0).Item("BMC_LOADD1").ToString() & "," & dt.Rows(0).Item("BMC_LOADD2").ToString())
                            Else
                                content = content.Replace("[Address]", dt.Rows(0).Item("BMC_LOADD1").ToString())
                            End If
                        End If

                        content = content.Replace("[contactno]", dt.Rows(0).Item("BMC_MOBILENO").ToString())

                        If blupper Then
                            content = content.Replace("[Ptype]", StrConv(dt.Rows(0).Item("PTC_DESC").ToString(), VbStrConv.Uppercase))
                        Else
                            content = content.Replace("[Ptype]", StrConv(dt.Rows(0).Item("PTC_DESC").ToString(), VbStrConv.ProperCase))
                        End If

                        ' The email placeholder is always cleared; no email value is read from
                        ' either table.
                        content = content.Replace("[email]", "")
                    End If
                    ' The PAN lookup is made only when the template asks for it. It runs whether
                    ' or not the patient-info lookup returned rows, and it is keyed by the bill's
                    ' PT_NO.
                    If content.IndexOf("[PANCARD]") <> -1 Then
                        strPANCard = objRegBll.GetPANCardDetails(dt.Rows(0).Item("PT_NO").ToString())
                        content = content.Replace("[PANCARD]", strPANCard)
                    End If

                Else
                    ' Walk-in bill with no patient number. The same fields are filled straight
                    ' from the bill row, with an empty patient id and no patient-info lookup, so
                    ' [PANCARD] is not touched in this branch.
                    content = content.Replace("[Patient Id]", "")
                    If blupper Then
                        content = content.Replace("[PatientName]", StrConv((dt.Rows(0).Item("SAC_ALIAS").ToString().Replace(".", "") & ". " & dt.Rows(0).Item("PTC_NAME").ToString()), VbStrConv.Uppercase))

                    Else
                        content = content.Replace("[PatientName]", StrConv((dt.Rows(0).Item("SAC_ALIAS").ToString().Replace(".", "") & ". " & dt.Rows(0).Item("PTC_NAME").ToString()), VbStrConv.ProperCase))
                    End If

                    Dim AgeType As String = ""
                    If Val(dt.Rows(0).Item("PTN_YEARAGE").ToString()) > 0 Then
                        AgeType = dt.Rows(0).Item("PTN_YEARAGE").ToString() & " Y"
                    ElseIf Val(dt.Rows(0).Item("PTN_MONTHAGE").ToString()) > 0 Then
                        AgeType = dt.Rows(0).Item("PTN_MONTHAGE").ToString() & " M"
                    ElseIf Val(dt.Rows(0).Item("PTN_DAYAGE").ToString()) > 0 Then
                        AgeType = dt.Rows(0).Item("PTN_DAYAGE").ToString() & " D"
                    Else
                        AgeType = dt.Rows(0).Item("PTN_YEARAGE").ToString() & " Y"
                    End If

                    content = content.Replace("[Age]", AgeType & " / " & GetGender(dt.Rows(0).Item("PTC_SEX")))

                    If blupper Then
                        If dt.Rows(0).Item("BMC_LOADD1").ToString() <> "" And dt.Rows(0).Item("BMC_LOADD2").ToString() <> "" Then
                            content = content.Replace("[Address]", StrConv(dt.Rows(0).Item("BMC_LOADD1").ToString() & "," & dt.Rows(0).Item("BMC_LOADD2").ToString(), VbStrConv.Uppercase))
                        Else
                            content = content.Replace("[Address]", StrConv(dt.Rows(0).Item("BMC_LOADD1").ToString(), VbStrConv.Uppercase))
                        End If
                    Else
                        If dt.Rows(0).Item("BMC_LOADD1").ToString() <> "" And dt.Rows(0).Item("BMC_LOADD2").ToString() <> "" Then
                            content = content.Replace("[Address]", dt.Rows(0).Item("BMC_LOADD1").ToString() & "," & dt.Rows(0).Item("BMC_LOADD2").ToString())
                        Else
                            content = content.Replace("[Address]", dt.Rows(0).Item("BMC_LOADD1").ToString())
                        End If
                    End If

                    content = content.Replace("[contactno]", dt.Rows(0).Item("BMC_MOBILENO").ToString())

                    If blupper Then
                        content = content.Replace("[Ptype]", StrConv(dt.Rows(0).Item("PTC_DESC").ToString(), VbStrConv.Uppercase))
                    Else
                        content = content.Replace("[Ptype]", StrConv(dt.Rows(0).Item("PTC_DESC").ToString(), VbStrConv.ProperCase))
                    End If

                    content = content.Replace("[email]", "")
                End If
                Dim objbill As New BillingBLL


                'Patient Registration info call

                content = content.Replace("[Bill No]", dt.Rows(0).Item("BM_NO").ToString())

                content = content.Replace("[Bill Date]", dt.Rows(0).Item("Bmd_Datei").ToString())


                If blupper Then
                    ' Doctor, department and scheme follow the same uppercase or proper-case rule
                    ' as the patient fields. Doctor qualification, on the next line but one, is
                    ' printed unchanged in both modes.
                    content = content.Replace("[doctor]", StrConv(dt.Rows(0).Item("DOC_NAME").ToString(), VbStrConv.Uppercase))
                    content = content.Replace("[department]", StrConv(dt.Rows(0).Item("DPC_DESC").ToString(), VbStrConv.Uppercase))
                    content = content.Replace("[SchemeName]", StrConv(dt.Rows(0).Item("SCC_DESC").ToString(), VbStrConv.Uppercase))
                Else
                    content = content.Replace("[doctor]", StrConv(dt.Rows(0).Item("DOC_NAME").ToString(), VbStrConv.ProperCase))
                    content = content.Replace("[department]", StrConv(dt.Rows(0).Item("DPC_DESC").ToString(), VbStrConv.ProperCase))
                    content = content.Replace("[SchemeName]", StrConv(dt.Rows(0).Item("SCC_DESC").ToString(), VbStrConv.ProperCase))
                End If
                content = content.Replace("[DoctorQual]", dt.Rows(0).Item("DOC_QUAL").ToString())

                ' Without a bed number, both the placeholder and the literal label text "Bed #"
                ' are removed from the template, so no empty label is printed.
                If dt.Rows(0).Item("BDC_NO").ToString() <> "" Then
                    content = content.Replace("[bed]", dt.Rows(0).Item("BDC_NO").ToString())
                Else
                    content = content.Replace("[bed]", "")
                    content = content.Replace("Bed #", "")

                End If

                ' Same pattern as the bed: an empty NSC_DESC removes both the [Ward] placeholder
                ' and the literal "Ward #" label.
                If dt.Rows(0).Item("NSC_DESC").ToString <> "" Then
                    If blupper Then
                        content = content.Replace("[Ward]", StrConv(dt.Rows(0).Item("NSC_DESC").ToString(), VbStrConv.Uppercase))
                    Else
                        content = content.Replace("[Ward]", StrConv(dt.Rows(0).Item("NSC_DESC").ToString(), VbStrConv.ProperCase))
                    End If
                Else
                    content = content.Replace("[Ward]", "")
                    content = content.Replace("Ward #", "")
                End If

                Dim strbillcr As String = ""
                ' Builds the payment-mode label from the bill's amount columns. Any exception here
                ' is swallowed, and [CardCredit] still receives whatever text had been built
                ' before the failure, possibly empty.
                Try

                    If dt.Rows.Count > 0 Then
                        ' "OP Credit" is set first, but a positive cash amount overwrites it with
                        ' "Cash". Card, cheque and credit are then appended with " & ". For
                        ' example, cash 100 and card 50 gives "Cash & Card", while an O bill with
                        ' no cash but a card payment gives "OP Credit & Card".
                        If dt.Rows(0).Item("Bmc_Cacr").ToString() = "O" Then
                            strbillcr = "OP Credit"
                        End If
                        If Val(dt.Rows(0).Item("Bmn_Cash")) > 0 Then
                            strbillcr = "Cash"
                        End If

                        If Val(dt.Rows(0).Item("Bmn_Card")) > 0 Then
                            strbillcr = IIf(strbillcr <> "", strbillcr & " & Card", "Card")
                        End If
                        If Val(dt.Rows(0).Item("Bmn_Cheque")) > 0 Then
                            strbillcr = IIf(strbillcr <> "", strbillcr & " & Cheque", "Cheque")
                        End If
                        If Val(dt.Rows(0).Item("Bmn_Credit")) > 0 Then
                            strbillcr = IIf(strbillcr <> "", strbillcr & " & Credit", "Credit")
                        End If
                        If blupper Then
                            ' Only the finished label is upper-cased; proper-case conversion is
                            ' never applied to it.
                            strbillcr = StrConv(strbillcr, VbStrConv.Uppercase)
                        End If
                    End If
                Catch ex As Exception

                End Try
                content = content.Replace("[CardCredit]", strbillcr)
                Dim ProcesscountPrint As Integer

                Dim dtAllowProcessCountForBill As New DataTable()
                Dim objUMBL As New MenuBLL()
                Dim strPreviewMenuid As String = "ALLOW_ORIGINAL_BILL_PRINT"
                Dim blAllowOriginalBillPrint As Boolean = False

                ' Fetches the current user's menu rights for the BL module. Holding the
                ' ALLOW_ORIGINAL_BILL_PRINT entry lets the user print reprints without the
                ' duplicate mark.
                dtAllowProcessCountForBill = objUMBL.GetUserMenuData(Session("HoCode"), Session("UserCode"), Session("UserName"), "BL", "S", "")

                If dtAllowProcessCountForBill.Rows.Count > 0 Then
                    For index As Integer = 0 To dtAllowProcessCountForBill.Rows.Count - 1
                        ' The scan does not stop at the first match; the flag only ever moves from
                        ' False to True, so extra matches change nothing.
                        If dtAllowProcessCountForBill.Rows(index)("CMENU_UNIQUEID").ToString() = strPreviewMenuid Then
                            blAllowOriginalBillPrint = True
                        End If
                    Next

                End If

                ' The count is read before this print is recorded. "Duplicate Bill" appears only
                ' when that count is above 1 and the user lacks the original-print right; in every
                ' other case the placeholder is cleared. The count is raised after the PDF is
                ' written, so the next call sees one more.
                ProcesscountPrint = bmi.GetPrintCount(billslno)
                Dim strmodifiedinfo As String = ""

                'for duplicate bill
                If ProcesscountPrint > 1 Then

                    If Not blAllowOriginalBillPrint Then
                        content = content.Replace("[DuplicateBill]", "Duplicate Bill")
                    Else
                        content = content.Replace("[DuplicateBill]", "")
                    End If

                Else
                    content = content.Replace("[DuplicateBill]", "")

                End If
                Dim BillType As String = dt.Rows(0).Item("BMC_CACR").ToString()

                Select Case BillType
                    Case "O"
                        ' The If operator short-circuits, so BMC_CANCEL is compared with "C" only
                        ' when it is not DBNull. A value of "C" appends " (Cancelled)" to the
                        ' title.
                        content = content.Replace("[Billtype]", "OP CREDIT BILL" & If(IsDBNull(dt.Rows(0).Item("BMC_CANCEL")), "", If(dt.Rows(0).Item("BMC_CANCEL") = "C", " (Cancelled)", "")))
                    Case "C"
                        content = content.Replace("[Billtype]", "CASH BILL" & If(IsDBNull(dt.Rows(0).Item("BMC_CANCEL")), "", If(dt.Rows(0).Item("BMC_CANCEL") = "C", " (Cancelled)", "")))
                    Case "R"
                        content = content.Replace("[Billtype]", "CREDIT BILL" & If(IsDBNull(dt.Rows(0).Item("BMC_CANCEL")), "", If(dt.Rows(0).Item("BMC_CANCEL") = "C", " (Cancelled)", "")))
                    Case "M"
                        content = content.Replace("[Billtype]", "COMPLIMENTARY BILL" & If(IsDBNull(dt.Rows(0).Item("BMC_CANCEL")), "", If(dt.Rows(0).Item("BMC_CANCEL") = "C", " (Cancelled)", "")))
                    Case "I"
                        content = content.Replace("[Billtype]", "IP CREDIT BILL" & If(IsDBNull(dt.Rows(0).Item("BMC_CANCEL")), "", If(dt.Rows(0).Item("BMC_CANCEL") = "C", " (Cancelled)", "")))

                End Select


                ' For bills whose BMC_IPOP is not "I", the literal " Bed No :" label text is
                ' stripped from the template.
                If dt.Rows(0).Item("BMC_IPOP").ToString() = "I" Then
                    content = content.Replace("[bed]", dt.Rows(0).Item("BDC_NO").ToString())
                Else
                    content = content.Replace(" Bed No :", "")
                End If
                If Not IsDBNull(dt.Rows(0).Item("PKC_DESC")) Then
                    ' Angle brackets in the package description are turned into entities, so they
                    ' print as text instead of being read as markup by the PDF converter. The item
                    ' descriptions below are treated the same way.
                    content = content.Replace("[Package]", dt.Rows(0).Item("Pkc_Desc").ToString().Replace("<", "&lt;").Replace(">", "&gt;"))
                Else
                    content = content.Replace("[Package]", String.Empty)
                End If
                ' A customer name also turns on the "Customer" caption. Without one, both the
                ' caption placeholder and the value placeholder are cleared.
                If Not IsDBNull(dt.Rows(0).Item("Cuc_Name")) Then
                    If blupper Then
                        content = content.Replace("[CustomerName]", StrConv(dt.Rows(0).Item("Cuc_Name").ToString(), VbStrConv.Uppercase))
                    Else
                        content = content.Replace("[CustomerName]", StrConv(dt.Rows(0).Item("Cuc_Name").ToString(), VbStrConv.ProperCase))
                    End If

                    content = content.Replace("[Customer]", "Customer")
                Else
                    content = content.Replace("[CustomerName]", String.Empty)
                    content = content.Replace("[Customer]", String.Empty)
                End If

                'Employee Name
                Dim stempcode As String = IIf(IsDBNull(dt.Rows(0).Item("Bmc_Empcode")), "", dt.Rows(0).Item("Bmc_Empcode"))
                ' A non-empty employee code turns on the "Employee Name" caption and prints
                ' EmpName, which becomes empty when it is DBNull.
                If stempcode <> "" Then
                    content = content.Replace("[StaffCredit]", "Employee Name")

                    content = content.Replace("[StaffName]", IIf(IsDBNull(dt.Rows(0).Item("EmpName")), "", dt.Rows(0).Item("EmpName")))
                Else
                    content = content.Replace("[StaffCredit]", "")
                    content = content.Replace("[StaffName]", "")
                End If


                ' Picks the template's layout entry for the item list. Every header, item and
                ' footer cell below loops over its Fields, skips invisible ones and emits a cell
                ' per field Id, so the column set and column order come from the template.
                PrintTable = PrintTableList.GetPrintTable("[item List]")
                stritems.AppendLine("<table id='tblproList'  cellspacing='0' cellpadding='2' style='" & PrintTable.TableStyle & "'>")
                stritems.AppendLine("<thead>")
                stritems.AppendLine("      <tr style='" & PrintTable.HeaderRowStyle & "' >")
                For Each pfField As PrintField In PrintTable.Fields
                    If pfField.Visible Then
                        Select Case pfField.Id
                            Case "Gross"
                                ' Gross and Discount cells carry a literal [DiscountHead] marker.
                                ' After the table is built, the marker becomes a hideDiscount
                                ' class attribute when the bill's total discount is zero or less,
                                ' so those columns can be hidden.
                                stritems.AppendLine("        <th [DiscountHead] style='" & pfField.HeaderStyle & PrintTable.HeaderDefaultCellStyle & "'>" & pfField.Title & "</th>")
                            Case "Discount"
                                stritems.AppendLine("        <th [DiscountHead] style='" & pfField.HeaderStyle & PrintTable.HeaderDefaultCellStyle & "'>" & pfField.Title & "</th>")
                            Case Else
                                stritems.AppendLine("        <th style='" & pfField.HeaderStyle & PrintTable.HeaderDefaultCellStyle & "'>" & pfField.Title & "</th>")

                        End Select
                    End If
                Next
                stritems.AppendLine("      </tr>")
                stritems.AppendLine("     </thead>")
                stritems.AppendLine("     <tbody >")
                ' ItemAdded becomes True only after the first package component row is written.
                ' Until then, every package-linked row first writes a bold package heading row.
                Dim ItemAdded As Boolean = False
                Dim OpdIpdtax As Boolean = False

                Dim dr As DataRow
                Dim disc As String = ""
                ' Bill-level running totals are kept as strings and converted on each addition.
                ' gross, otherdiscount, TotNetAmt, TotalTax and totcess all start at "0" and feed
                ' the footer row and the summary placeholders.
                Dim gross As String = "0"
                Dim discount As String = "0"
                Dim otherdiscount As String = "0"
                Dim TotalTax As String = "0"
                Dim totcess As String = "0"
                Dim TotNetAmt As String = "0"
                Dim OtherItemdisc As Double = 0

                ' Select() with no filter returns every row of the billed-details table, in table
                ' order, so item lines print in that order.
                For Each dr In dt.Select

                    Dim dt_detl As New DataTable
                    Dim strnetamt As String = "0"
                    Dim Scheme_cptCode As String = ""
                    Dim strtaxamt As Decimal = 0.0
                    Dim strcessamt As Decimal = 0.0
                    Dim strgrossamt As Decimal = 0.0

                    Dim striNetamt As Decimal = 0.0
                    Dim grosstot As Decimal = 0.0

                    Dim Other_ProcName As String = "0"
                    Dim otherSchemeDescp As String = "0"
                    Dim strentry_type As String = "0"
                    Dim cgst As String = "0"
                    Dim sgst As Decimal = 0
                    Dim cgstamt As Decimal = 0
                    Dim cgstTot As String = "0"
                    Dim cess As String = "0"
                    Dim TaxableAmount As Decimal
                    Dim SchemeDescp As String = "0"
                    Dim strQty As String = "0"
                    Dim hidRefund As String = ""
                    Dim strUnitPrice As String = "0"
                    Dim totDeduct As Decimal = 0


                    Dim Refundqty As Decimal = 0

                    Dim discountamt As Decimal = 0
                    Dim Refundgross As Decimal = 0
                    Dim Noninsurance_Discount_amt As Decimal = 0
                    Dim netamtbaseond As Decimal = 0
                    Dim RefundAmtAfterDedudction As Decimal = 0
                    Dim RefundTaxamt As Decimal = 0
                    Dim Refundcessamt As Decimal = 0
                    Dim RefundDiscNoninsAmt As Decimal = 0
                    Dim Refundcgst As Decimal = 0
                    Dim Refundsgst As Decimal = 0
                    strQty = dr("Units").ToString()
                    Dim TotalRefundAMTAfterDiscount As Decimal
                    Dim RefundPayableAfterDiscount
                    Dim ProcedureRefundPayable As Decimal
                    Dim ProcedureRefundCopayment As Decimal
                    strQty = dr("Units").ToString()
                    Dim netamtCal As Decimal = 0

                    ' Per-row inputs. disc is the discount percent and discount the stored
                    ' discount amount. TaxableAmount and striNetamt both start from NetAmt, cgst
                    ' holds the row's tax amount, and cgstamt and sgst hold its two tax splits.
                    ' Ded and Co are read as percentages for the refund maths below.
                    strUnitPrice = FormatNumber(Convert.ToDouble(dr("Rate")), decimalCount)
                    disc = dr("Disc").ToString()
                    discount = dr("DiscAmt").ToString()
                    TaxableAmount = CDec(dr("NetAmt").ToString())
                    cgst = Val(dr("taxamt"))
                    cess = Val(dr("Bdn_Totcess"))
                    cgstamt = Val(dr("Bdn_Taxsplit1"))
                    sgst = Val(dr("Bdn_Taxsplit2"))
                    striNetamt = Convert.ToDouble(dr("NetAmt").ToString())
                    Other_ProcName = dr("Ded").ToString()
                    otherSchemeDescp = dr("Co").ToString()

                    ProcedureRefundPayable = 0
                    ProcedureRefundCopayment = 0
                    RefundAmtAfterDedudction = 0
                    RefundTaxamt = 0
                    Refundcessamt = 0
                    RefundDiscNoninsAmt = 0
                    discountamt = 0

                    ' Refund print only: works out how much quantity is left on this row after
                    ' refunds, and overwrites strQty with it. Outside this block all refund
                    ' amounts stay 0, so the later subtractions leave the row unchanged.
                    If RefundNewBillPrint Then

                        netamtbaseond = 0
                        RefundPayableAfterDiscount = 0
                        Noninsurance_Discount_amt = 0
                        Refundgross = 0

                        ' The discount is taken from the full rate times units. For example, rate
                        ' 100, units 2 and disc 10 give Refundgross 200, discountamt 20 and
                        ' RefundPayableAfterDiscount 180. An empty disc skips all of this and sets
                        ' discountamt to 0.
                        If disc <> "" Then
                            discountamt = ((Convert.ToDecimal(dr("Rate")) * Convert.ToDecimal(strQty)) * Convert.ToDecimal(disc)) / 100
                            Refundgross = Convert.ToDecimal(dr("Rate")) * Convert.ToDecimal(strQty)
                            RefundPayableAfterDiscount = Refundgross - discountamt
                            ' BMC_COPERBASEDON picks the base for the Ded percentage. N and D use
                            ' gross; G uses gross after discount. For example, with gross 200,
                            ' discounted 180 and Ded 5, N and D give 10 and G gives 9. Any other
                            ' code leaves the amount at 0.
                            If dr("BMC_COPERBASEDON") = "N" Then
                                Noninsurance_Discount_amt = (Refundgross * Convert.ToDecimal(Other_ProcName)) / 100
                            ElseIf dr("BMC_COPERBASEDON") = "G" Then
                                Noninsurance_Discount_amt = (RefundPayableAfterDiscount * Convert.ToDecimal(Other_ProcName)) / 100
                            ElseIf dr("BMC_COPERBASEDON") = "D" Then
                                Noninsurance_Discount_amt = (Refundgross * Convert.ToDecimal(Other_ProcName)) / 100

                            End If
                            Dim RefundPayableafterBaseon As Decimal = Refundgross - Noninsurance_Discount_amt

                            ' The Co percentage is applied to gross less the Ded amount for N and
                            ' D, and to the plain gross for other codes. For D, the discount is
                            ' then recomputed on what remains. For example, gross 200, Ded amount
                            ' 10 and Co 10 give 19, so the discount is (200 - 29) × 10% = 17.1.
                            If dr("BMC_COPERBASEDON") = "N" Then
                                netamtbaseond = (RefundPayableafterBaseon * Convert.ToDecimal(otherSchemeDescp)) / 100
                            ElseIf dr("BMC_COPERBASEDON") = "D" Then
                                discountamt = "0"
                                netamtbaseond = (RefundPayableafterBaseon * Convert.ToDecimal(otherSchemeDescp)) / 100
                                discountamt = ((((Convert.ToDecimal(dr("Rate")) * Convert.ToDecimal(strQty)) - (netamtbaseond + Noninsurance_Discount_amt)) * Convert.ToDecimal(disc)) / 100)
                            Else
                                netamtbaseond = ((Convert.ToDecimal(dr("Rate")) * Convert.ToDecimal(strQty)) * Convert.ToDecimal(otherSchemeDescp)) / 100
                            End If
                        Else

                            discountamt = 0
                        End If

                        Dim objbill1 As New BillingBLL

                        ' Refund totals are fetched per item, keyed by bill, ProcedureCode,
                        ' Bmc_Cnt and hospital. If no refund row comes back, Refundqty stays 0 and
                        ' this item prints with zero quantity, which hides it.
                        dt_detl = objbill1.GetRefundedQuantityRequested(billslno, dr("ProcedureCode"), dr("Bmc_Cnt"), Session.Item("HoCode").ToString())

                        If dt_detl.Rows.Count > 0 Then

                            ' Each refund column becomes 0 when it is DBNull. The refunded
                            ' discount, tax, split and cess amounts are subtracted from this row's
                            ' figures after the quantity is settled.
                            ProcedureRefundPayable = Convert.ToDecimal(IIf(IsDBNull(dt_detl.Rows(0).Item("BDN_REFUNDAMT")), "0", dt_detl.Rows(0).Item("BDN_REFUNDAMT")))
                            RefundTaxamt = Convert.ToDecimal(IIf(IsDBNull(dt_detl.Rows(0).Item("REFUNDTAXAMT")), "0", dt_detl.Rows(0).Item("REFUNDTAXAMT")))
                            RefundDiscNoninsAmt = Convert.ToDecimal(IIf(IsDBNull(dt_detl.Rows(0).Item("REFUNDDISCOUNTAMT")), "0", dt_detl.Rows(0).Item("REFUNDDISCOUNTAMT")))
                            Refundcgst = Convert.ToDecimal(IIf(IsDBNull(dt_detl.Rows(0).Item("REFUNDSPLIT1")), "0", dt_detl.Rows(0).Item("REFUNDSPLIT1")))
                            Refundsgst = Convert.ToDecimal(IIf(IsDBNull(dt_detl.Rows(0).Item("REFUNDSPLIT2")), "0", dt_detl.Rows(0).Item("REFUNDSPLIT2")))
                            Refundcessamt = Convert.ToDecimal(IIf(IsDBNull(dt_detl.Rows(0).Item("REFUNDCESSAMT")), "0", dt_detl.Rows(0).Item("REFUNDCESSAMT")))
                            If ProcedureRefundPayable > 0 Then
                                If discountamt = 0 Then
                                    ' Without a discount, refunded quantity is the refund amount
                                    ' divided by the rate. For example, refund 100 at rate 100 on
                                    ' 3 units leaves 3 - 1 = 2 units.
                                    ProcedureRefundCopayment = ProcedureRefundPayable / Convert.ToDecimal(dr("Rate"))
                                    Refundqty = Convert.ToDecimal(strQty) - ProcedureRefundCopayment
                                Else
                                    ' With a discount, the refund's share of the discount is added
                                    ' back before the remaining value is turned into units. For
                                    ' example, NetAmt 180, refund 90 and discountamt 20 give a
                                    ' factor of 2 and a share of 10, so (180 + 20) - (90 + 10) =
                                    ' 100, which is 1 unit at rate 100.
                                    If (TaxableAmount - (ProcedureRefundPayable)) > 0 Then
                                        Dim refundfact As Decimal
                                        refundfact = TaxableAmount / ProcedureRefundPayable
                                        Dim refundcopay As Decimal
                                        refundcopay = discountamt / refundfact
                                        RefundAmtAfterDedudction = (TaxableAmount + discountamt) - (ProcedureRefundPayable + refundcopay)
                                    Else
                                        ' When the refund covers the whole taxable amount or more,
                                        ' no discount share is added back. The result is then zero
                                        ' or negative, and the quantity stays 0.
                                        RefundAmtAfterDedudction = TaxableAmount - ProcedureRefundPayable

                                    End If

                                    If RefundAmtAfterDedudction > 0 Then
                                        Refundqty = RefundAmtAfterDedudction / Convert.ToDecimal(dr("Rate"))
                                    End If

                                End If


                            Else
                                ' A refund row with no positive refund amount keeps the billed
                                ' quantity unchanged.
                                Refundqty = strQty

                            End If

                        End If
                        ' A non-positive remaining quantity is forced to 0. The row still adds to
                        ' the totals but fails the quantity check further down, so no line is
                        ' printed for it.
                        If Refundqty > 0 Then
                            strQty = Refundqty

                        Else
                            strQty = 0

                        End If


                    End If

                    ' The quantity is stored as text with 2 decimals, for example "2.00". That
                    ' text is printed in the Qty cell and converted back for the gross calculation
                    ' and the quantity check.
                    strQty = FormatNumber(CDec(strQty), 2)
                    ' Refunded discount, tax and cess are taken off the row's stored figures.
                    ' Option Strict Off converts the strings to numbers and the results back to
                    ' strings.
                    discount = discount - RefundDiscNoninsAmt
                    cgst = cgst - RefundTaxamt
                    cess = cess - Refundcessamt

                    If RefundNewBillPrint Then


                        If Val(strQty) > 0 Then
                            ' In refund mode, gross is the original units times rate, less the
                            ' refund amount and the refunded discount. For example, 3 × 100 - (100
                            ' + 0) = 200. A zero remaining quantity leaves grosstot at 0.
                            grosstot = (Val(dr("Units")) * Val(dr("Rate"))) - (ProcedureRefundPayable + RefundDiscNoninsAmt)
                        End If
                        striNetamt = grosstot - Val(discount)

                    Else
                        ' Normal mode uses the formatted quantity. For example, "2.00" × 150 =
                        ' 300, and with a discount of 30 the net is 270.
                        grosstot = Convert.ToDecimal(strQty) * Convert.ToDecimal(dr("Rate"))

                        striNetamt = grosstot - Convert.ToDouble(discount)

                    End If
                    ' The split totals accumulate every row, including rows with zero quantity
                    ' that are not printed.
                    totcgst = totcgst + (cgstamt - Refundcgst)
                    totsgst += (sgst - Refundsgst)
                    TotNetAmt = Convert.ToDecimal(TotNetAmt) + striNetamt

                    ' cgstTot and cess are reformatted to decimalCount places before being summed,
                    ' so the totals add the rounded per-row values.
                    cgstTot = FormatNumber(cgst, decimalCount)
                    cess = FormatNumber(cess, decimalCount)

                    Dim TempGross As Decimal = Convert.ToDecimal(gross) + grosstot

                    gross = TempGross.ToString

                    ' These running totals are updated before the quantity check, so rows that end
                    ' up hidden still count. otherdiscount also decides, row by row, whether a
                    ' cell receives the [DiscountHead] marker.
                    otherdiscount = (Convert.ToDouble(otherdiscount) + Convert.ToDouble(discount)).ToString()
                    TotalTax = (Convert.ToDouble(TotalTax) + Convert.ToDouble(cgstTot)).ToString()
                    totcess = (Convert.ToDouble(totcess) + Convert.ToDouble(cess)).ToString()
                    If Convert.ToDouble(strQty) > 0 Then
                        ' Rows with a scheme code that are not insured add their NetAmt to
                        ' OtherItemdisc, which later becomes the [noninsamt] value.
                        If Not IsDBNull(dr("Sc_Code")) And dr("Insured") = "N" Then

                            OtherItemdisc = OtherItemdisc + dr("NetAmt")
                        End If

                        ' Only rows with no package code text and a null pk_code print as plain
                        ' numbered lines. Every other row goes to the package and other-procedures
                        ' layout in the Else branch.
                        If dr("packagecode").ToString().Trim = "" And IsDBNull(dr("pk_code")) Then
                            SL_NO = SL_NO + 1
                            stritems.AppendLine("<tr style='" & PrintTable.ItemRowStyle & "' >")
                            For Each pfField As PrintField In PrintTable.Fields
                                If pfField.Visible Then
                                    Select Case pfField.Id
                                        Case "Sl#"
                                            stritems.AppendLine("<td style='" & pfField.ItemStyle & PrintTable.ItemDefaultCellStyle & "'>" & SL_NO & "</td>")
                                        Case "Description"
                                            ' The description is the procedure name with angle
                                            ' brackets escaped, followed by the short code in
                                            ' parentheses when there is one.
                                            stritems.AppendLine("<td style='" & pfField.ItemStyle & PrintTable.ItemDefaultCellStyle & "'>" & dr("Procedure").ToString().Replace("<", "&lt;").Replace(">", "&gt;") & IIf(Not IsDBNull(dr("SHORT_CODE")), " (" & dr("SHORT_CODE") & ")", "") & "</td>")
                                        Case "SchemeDescription"
                                            ' The scheme description falls back to the procedure
                                            ' name when SCHEME_DESC is null. The short code and a
                                            ' " ( CPT : code)" suffix are appended when present.
                                            stritems.AppendLine("<td style='" & pfField.ItemStyle & PrintTable.ItemDefaultCellStyle & "'>" & IIf(Not IsDBNull(dr("SCHEME_DESC")), dr("SCHEME_DESC").ToString().Replace("<", "&lt;").Replace(">", "&gt;") & "", dr("Procedure").ToString().Replace("<", "&lt;").Replace(">", "&gt;")) & IIf(Not IsDBNull(dr("SHORT_CODE")), " (" & dr("SHORT_CODE") & ")", "") & IIf(Not IsDBNull(dr("SCHEME_CPTCODE")), " ( CPT : " & dr("SCHEME_CPTCODE") & ")", "") & "</td>")
                                        Case "Qty"
                                            stritems.AppendLine("<td style='" & pfField.ItemStyle & PrintTable.ItemDefaultCellStyle & "'>" & strQty & "</td>")
                                        Case "UnitPrice"
                                            ' TriState.False in the fifth argument turns off digit
                                            ' grouping. Table cells therefore print 12345.60 even
                                            ' where the placeholder values formatted with the
                                            ' default setting would show grouping separators.
                                            stritems.AppendLine("<td style='" & pfField.ItemStyle & PrintTable.ItemDefaultCellStyle & "'>" & FormatNumber(dr("Rate"), decimalCount, , , TriState.False) & "</td>")
                                        Case "Gross"
                                            ' otherdiscount is a running total. Cells of rows
                                            ' printed before any discount has accumulated get the
                                            ' marker, and later ones do not.
                                            If (CDbl(otherdiscount) <= 0) Then
                                                stritems.AppendLine("<td  [DiscountHead] style='" & pfField.ItemStyle & PrintTable.ItemDefaultCellStyle & "'>" & FormatNumber(grosstot, decimalCount, , , TriState.False) & "</td>")
                                            Else
                                                stritems.AppendLine("<td style='" & pfField.ItemStyle & PrintTable.ItemDefaultCellStyle & "'>" & FormatNumber(grosstot, decimalCount, , , TriState.False) & "</td>")
                                            End If
                                        Case "Discount"
                                            If (CDbl(otherdiscount) <= 0) Then
                                                stritems.AppendLine("<td   [DiscountHead] style='" & pfField.ItemStyle & PrintTable.ItemDefaultCellStyle & "'>" & FormatNumber(discount, decimalCount, , , TriState.False) & "</td>")
                                            Else
                                                stritems.AppendLine("<td style='" & pfField.ItemStyle & PrintTable.ItemDefaultCellStyle & "'>" & FormatNumber(discount, decimalCount, , , TriState.False) & "</td>")
                                            End If
                                        Case "NetAmount"
                                            stritems.AppendLine("<td style='" & pfField.ItemStyle & PrintTable.ItemDefaultCellStyle & "'>" & FormatNumber(striNetamt, decimalCount, , , TriState.False) & "</td>")
                                        Case "Tax"
                                            ' The Tax cell prints the row's tax column exactly as
                                            ' stored, without formatting.
                                            stritems.AppendLine("<td style='" & pfField.ItemStyle & PrintTable.ItemDefaultCellStyle & "'>" & dr("tax") & "</td>")
                                        Case "Cess"
                                            stritems.AppendLine("<td style='" & pfField.ItemStyle & PrintTable.ItemDefaultCellStyle & "'>" & FormatNumber(dr("Bdn_Totcess"), decimalCount, , , TriState.False) & "</td>")
                                        Case "TaxAmt"
                                            stritems.AppendLine("<td style='" & pfField.ItemStyle & PrintTable.ItemDefaultCellStyle & "'>" & FormatNumber(cgstTot, decimalCount, , , TriState.False) & "</td>")
                                        Case "TotalAmt"
                                            ' The row total is net amount plus tax amount; cess is
                                            ' shown in its own column and is not included.
                                            stritems.AppendLine("<td style='" & pfField.ItemStyle & PrintTable.ItemDefaultCellStyle & "'>" & FormatNumber((striNetamt + cgstTot), decimalCount, , , TriState.False) & "</td>")
                                        Case "CGST%"

                                            ' The CGST% and SGST% columns both print the same
                                            ' Bdn_Taxsplitper value.
                                            stritems.AppendLine("<td style='" & pfField.ItemStyle & PrintTable.ItemDefaultCellStyle & "'>" & FormatNumber(dr("Bdn_Taxsplitper"), 2) & "</td>")
                                        Case "CGSTAmt"

                                            stritems.AppendLine("<td style='" & pfField.ItemStyle & PrintTable.ItemDefaultCellStyle & "'>" & FormatNumber(cgstamt, decimalCount, , , TriState.False) & "</td>")
                                        Case "SGST%"

                                            stritems.AppendLine("<td style='" & pfField.ItemStyle & PrintTable.ItemDefaultCellStyle & "'>" & FormatNumber(dr("Bdn_Taxsplitper"), 2) & "</td>")
                                        Case "SGSTAmt"

                                            stritems.AppendLine("<td style='" & pfField.ItemStyle & PrintTable.ItemDefaultCellStyle & "'>" & FormatNumber(sgst, decimalCount, , , TriState.False) & "</td>")
                                    End Select
                                End If
                            Next
                            stritems.AppendLine("</tr>")
                        Else

                            ' The package heading row is written before each package-linked row
                            ' until the first component row sets ItemAdded. It shows the package
                            ' description in bold and the package-level detlNetamt and
                            ' detltotDisAmt figures.
                            If Not ItemAdded Then
                                stritems.AppendLine("<tr style='" & PrintTable.ItemRowStyle & "' >")
                                For Each pfField As PrintField In PrintTable.Fields
                                    If pfField.Visible Then
                                        Select Case pfField.Id
                                            Case "Sl#"
                                                stritems.AppendLine("<td style='" & pfField.ItemStyle & PrintTable.ItemDefaultCellStyle & "'></td>")
                                            Case "Description"
                                                stritems.AppendLine("<td style='" & pfField.ItemStyle & PrintTable.ItemDefaultCellStyle & "'><b>" & IIf(IsDBNull(dr("PKC_DESC")), "", dr("PKC_DESC").ToString().Replace("<", "&lt;").Replace(">", "&gt;")) & "</b></td>")
                                            Case "SchemeDescription"
                                                stritems.AppendLine("<td style='" & pfField.ItemStyle & PrintTable.ItemDefaultCellStyle & "'></td>")
                                            Case "Qty"
                                                stritems.AppendLine("<td style='" & pfField.ItemStyle & PrintTable.ItemDefaultCellStyle & "'></td>")
                                            Case "UnitPrice"
                                                stritems.AppendLine("<td style='" & pfField.ItemStyle & PrintTable.ItemDefaultCellStyle & "'></td>")
                                            Case "Gross"
                                                If (CDbl(otherdiscount) <= 0) Then
                                                    ' Package gross is shown as the detail net amount
                                                    ' plus the detail discount, and the discount and net
                                                    ' cells show those two parts.
                                                    stritems.AppendLine("<td  [DiscountHead] style='" & pfField.ItemStyle & PrintTable.ItemDefaultCellStyle & "'>" & FormatNumber(dr("detlNetamt") + dr("detltotDisAmt"), decimalCount, , , TriState.False) & "</td>")
                                                Else
                                                    stritems.AppendLine("<td style='" & pfField.ItemStyle & PrintTable.ItemDefaultCellStyle & "'>" & FormatNumber(dr("detlNetamt") + dr("detltotDisAmt"), decimalCount, , , TriState.False) & "</td>")
                                                End If
                                            Case "Discount"
                                                If (CDbl(otherdiscount) <= 0) Then
                                                    stritems.AppendLine("<td  [DiscountHead] style='" & pfField.ItemStyle & PrintTable.ItemDefaultCellStyle & "'>" & FormatNumber(dr("detltotDisAmt"), decimalCount, , , TriState.False) & "</td>")
                                                Else
                                                    stritems.AppendLine("<td style='" & pfField.ItemStyle & PrintTable.ItemDefaultCellStyle & "'>" & FormatNumber(dr("detltotDisAmt"), decimalCount, , , TriState.False) & "</td>")
                                                End If

                                            Case "NetAmount"
                                                stritems.AppendLine("<td style='" & pfField.ItemStyle & PrintTable.ItemDefaultCellStyle & "'>" & FormatNumber(dr("detlNetamt"), decimalCount, , , TriState.False) & "</td>")
                                            Case "Tax"
                                                stritems.AppendLine("<td style='" & pfField.ItemStyle & PrintTable.ItemDefaultCellStyle & "'>" & dr("tax") & "</td>")
                                            Case "Cess"
                                                stritems.AppendLine("<td style='" & pfField.ItemStyle & PrintTable.ItemDefaultCellStyle & "'>" & FormatNumber(dr("Bdn_Totcess"), decimalCount, , , TriState.False) & "</td>")
                                            Case "TaxAmt"
                                                stritems.AppendLine("<td style='" & pfField.ItemStyle & PrintTable.ItemDefaultCellStyle & "'>" & FormatNumber(cgstTot, decimalCount, , , TriState.False) & "</td>")
                                            Case "TotalAmt"
                                                stritems.AppendLine("<td style='" & pfField.ItemStyle & PrintTable.ItemDefaultCellStyle & "'>" & FormatNumber((striNetamt + cgstTot), decimalCount, , , TriState.False) & "</td>")
                                            Case "CGST%"

                                                stritems.AppendLine("<td style='" & pfField.ItemStyle & PrintTable.ItemDefaultCellStyle & "'>" & FormatNumber(dr("Bdn_Taxsplitper"), 2) & "</td>")
                                            Case "CGSTAmt"

                                                stritems.AppendLine("<td style='" & pfField.ItemStyle & PrintTable.ItemDefaultCellStyle & "'>" & FormatNumber(cgstamt, decimalCount, , , TriState.False) & "</td>")
                                            Case "SGST%"

                                                stritems.AppendLine("<td style='" & pfField.ItemStyle & PrintTable.ItemDefaultCellStyle & "'>" & FormatNumber(dr("Bdn_Taxsplitper"), 2) & "</td>")
                                            Case "SGSTAmt"

                                                stritems.AppendLine("<td style='" & pfField.ItemStyle & PrintTable.ItemDefaultCellStyle & "'>" & FormatNumber(sgst, decimalCount, , , TriState.False) & "</td>")
                                        End Select
                                    End If
                                Next
                                stritems.AppendLine("</tr>")
                            End If

                            ' After at least one package component has printed, the first row with
                            ' a blank package code opens the "Other Procedures" section. It writes
                            ' one heading row and then this row as item 1.
                            If ItemAdded And blOtherProcitems = False And dr("packagecode").ToString().Trim = "" Then
                                ' Numbering restarts, so the first procedure under the heading
                                ' gets Sl# 1.
                                SL_NO = 0

                                stritems.AppendLine("<tr style='" & PrintTable.ItemRowStyle & "' >")
                                For Each pfField As PrintField In PrintTable.Fields
                                    If pfField.Visible Then
                                        Select Case pfField.Id
                                            Case "Sl#"
                                                stritems.AppendLine("<td style='" & pfField.ItemStyle & PrintTable.ItemDefaultCellStyle & "'></td>")
                                            Case "Description"
                                                stritems.AppendLine("<td style='" & pfField.ItemStyle & PrintTable.ItemDefaultCellStyle & "'><b>Other Procedures</b></td>")
                                            Case "SchemeDescription"
                                                stritems.AppendLine("<td style='" & pfField.ItemStyle & PrintTable.ItemDefaultCellStyle & "'></td>")
                                            Case "Qty"
                                                stritems.AppendLine("<td style='" & pfField.ItemStyle & PrintTable.ItemDefaultCellStyle & "'></td>")
                                            Case "UnitPrice"
                                                stritems.AppendLine("<td style='" & pfField.ItemStyle & PrintTable.ItemDefaultCellStyle & "'></td>")
                                            Case "Gross"
                                                If (CDbl(otherdiscount) <= 0) Then
                                                    stritems.AppendLine("<td [DiscountHead] style='" & pfField.ItemStyle & PrintTable.ItemDefaultCellStyle & "'></td>")
                                                Else
                                                    stritems.AppendLine("<td style='" & pfField.ItemStyle & PrintTable.ItemDefaultCellStyle & "'></td>")
                                                End If
                                            Case "Discount"
                                                If (CDbl(otherdiscount) <= 0) Then
                                                    stritems.AppendLine("<td  [DiscountHead] style='" & pfField.ItemStyle & PrintTable.ItemDefaultCellStyle & "'></td>")
                                                Else
                                                    stritems.AppendLine("<td style='" & pfField.ItemStyle & PrintTable.ItemDefaultCellStyle & "'></td>")
                                                End If
                                            Case "NetAmount"
                                                stritems.AppendLine("<td style='" & pfField.ItemStyle & PrintTable.ItemDefaultCellStyle & "'></td>")
                                            Case "Tax"
                                                ' The heading row prints empty price cells, but its
                                                ' tax, cess and tax-split cells show the current
                                                ' row's figures.
                                                stritems.AppendLine("<td style='" & pfField.ItemStyle & PrintTable.ItemDefaultCellStyle & "'>" & dr("tax") & "</td>")
                                            Case "Cess"
                                                stritems.AppendLine("<td style='" & pfField.ItemStyle & PrintTable.ItemDefaultCellStyle & "'>" & FormatNumber(dr("Bdn_Totcess"), decimalCount, , , TriState.False) & "</td>")

                                            Case "TaxAmt"
                                                stritems.AppendLine("<td style='" & pfField.ItemStyle & PrintTable.ItemDefaultCellStyle & "'>" & FormatNumber(cgstTot, decimalCount, , , TriState.False) & "</td>")
                                            Case "TotalAmt"
                                                stritems.AppendLine("<td style='" & pfField.ItemStyle & PrintTable.ItemDefaultCellStyle & "'>" & FormatNumber((striNetamt + cgstTot), decimalCount, , , TriState.False) & "</td>")
                                            Case "CGST%"

                                                stritems.AppendLine("<td style='" & pfField.ItemStyle & PrintTable.ItemDefaultCellStyle & "'>" & FormatNumber(dr("Bdn_Taxsplitper"), 2) & "</td>")
                                            Case "CGSTAmt"

                                                stritems.AppendLine("<td style='" & pfField.ItemStyle & PrintTable.ItemDefaultCellStyle & "'>" & FormatNumber(cgstamt, decimalCount, , , TriState.False) & "</td>")
                                            Case "SGST%"

                                                stritems.AppendLine("<td style='" & pfField.ItemStyle & PrintTable.ItemDefaultCellStyle & "'>" & FormatNumber(dr("Bdn_Taxsplitper"), 2) & "</td>")
                                            Case "SGSTAmt"

                                                stritems.AppendLine("<td style='" & pfField.ItemStyle & PrintTable.ItemDefaultCellStyle & "'>" & FormatNumber(sgst, decimalCount, , , TriState.False) & "</td>")
                                        End Select
                                    End If
                                Next
                                stritems.AppendLine("</tr>")

                                SL_NO = SL_NO + 1
                                stritems.AppendLine("<tr style='" & PrintTable.ItemRowStyle & "' >")
                                For Each pfField As PrintField In PrintTable.Fields
                                    If pfField.Visible Then
                                        Select Case pfField.Id
                                            Case "Sl#"
                                                stritems.AppendLine("<td style='" & pfField.ItemStyle & PrintTable.ItemDefaultCellStyle & "'>" & SL_NO & "</td>")
                                            Case "Description"
                                                stritems.AppendLine("<td style='" & pfField.ItemStyle & PrintTable.ItemDefaultCellStyle & "'>" & dr("Procedure").ToString().Replace("<", "&lt;").Replace(">", "&gt;") & IIf(Not IsDBNull(dr("SHORT_CODE")), " (" & dr("SHORT_CODE") & ")", "") & "</td>")
                                            Case "SchemeDescription"
                                                stritems.AppendLine("<td style='" & pfField.ItemStyle & PrintTable.ItemDefaultCellStyle & "'>" & IIf(Not IsDBNull(dr("SCHEME_DESC")), dr("SCHEME_DESC").ToString().Replace("<", "&lt;").Replace(">", "&gt;") & "", dr("Procedure").ToString().Replace("<", "&lt;").Replace(">", "&gt;")) & IIf(Not IsDBNull(dr("SHORT_CODE")), " (" & dr("SHORT_CODE") & ")", "") & IIf(Not IsDBNull(dr("SCHEME_CPTCODE")), " ( CPT : " & dr("SCHEME_CPTCODE") & ")", "") & "</td>")
                                            Case "Qty"
                                                stritems.AppendLine("<td style='" & pfField.ItemStyle & PrintTable.ItemDefaultCellStyle & "'>" & strQty & "</td>")
                                            Case "UnitPrice"
                                                stritems.AppendLine("<td style='" & pfField.ItemStyle & PrintTable.ItemDefaultCellStyle & "'>" & FormatNumber(dr("Rate"), decimalCount, , , TriState.False) & "</td>")
                                            Case "Gross"
                                                If (CDbl(otherdiscount) <= 0) Then
                                                    stritems.AppendLine("<td  [DiscountHead]  style='" & pfField.ItemStyle & PrintTable.ItemDefaultCellStyle & "'>" & FormatNumber(grosstot, decimalCount, , , TriState.False) & "</td>")
                                                Else
                                                    stritems.AppendLine("<td style='" & pfField.ItemStyle & PrintTable.ItemDefaultCellStyle & "'>" & FormatNumber(grosstot, decimalCount, , , TriState.False) & "</td>")
                                                End If
                                            Case "Discount"
                                                If (CDbl(otherdiscount) <= 0) Then
                                                    stritems.AppendLine("<td  [DiscountHead] style='" & pfField.ItemStyle & PrintTable.ItemDefaultCellStyle & "'>" & FormatNumber(discount, decimalCount, , , TriState.False) & "</td>")
                                                Else
                                                    stritems.AppendLine("<td style='" & pfField.ItemStyle & PrintTable.ItemDefaultCellStyle & "'>" & FormatNumber(discount, decimalCount, , , TriState.False) & "</td>")
                                                End If
                                            Case "NetAmount"
                                                stritems.AppendLine("<td style='" & pfField.ItemStyle & PrintTable.ItemDefaultCellStyle & "'>" & FormatNumber(striNetamt, decimalCount, , , TriState.False) & "</td>")
                                            Case "Tax"
                                                stritems.AppendLine("<td style='" & pfField.ItemStyle & PrintTable.ItemDefaultCellStyle & "'>" & dr("tax") & "</td>")
                                            Case "Cess"
                                                stritems.AppendLine("<td style='" & pfField.ItemStyle & PrintTable.ItemDefaultCellStyle & "'>" & FormatNumber(dr("Bdn_Totcess"), decimalCount, , , TriState.False) & "</td>")
                                            Case "TaxAmt"
                                                stritems.AppendLine("<td style='" & pfField.ItemStyle & PrintTable.ItemDefaultCellStyle & "'>" & FormatNumber(cgstTot, decimalCount, , , TriState.False) & "</td>")
                                            Case "TotalAmt"
                                                stritems.AppendLine("<td style='" & pfField.ItemStyle & PrintTable.ItemDefaultCellStyle & "'>" & FormatNumber((striNetamt + cgstTot), decimalCount, , , TriState.False) & "</td>")
                                            Case "CGST%"

                                                stritems.AppendLine("<td style='" & pfField.ItemStyle & PrintTable.ItemDefaultCellStyle & "'>" & FormatNumber(dr("Bdn_Taxsplitper"), 2) & "</td>")
                                            Case "CGSTAmt"

                                                stritems.AppendLine("<td style='" & pfField.ItemStyle & PrintTable.ItemDefaultCellStyle & "'>" & FormatNumber(cgstamt, decimalCount, , , TriState.False) & "</td>")
                                            Case "SGST%"

                                                stritems.AppendLine("<td style='" & pfField.ItemStyle & PrintTable.ItemDefaultCellStyle & "'>" & FormatNumber(dr("Bdn_Taxsplitper"), 2) & "</td>")
                                            Case "SGSTAmt"

                                                stritems.AppendLine("<td style='" & pfField.ItemStyle & PrintTable.ItemDefaultCellStyle & "'>" & FormatNumber(sgst, decimalCount, , , TriState.False) & "</td>")
                                        End Select
                                    End If
                                Next
                                stritems.AppendLine("</tr>")
                                ' From now on, later rows skip the heading and go to the
                                ' AlreadyOtherSection branch.
                                blOtherProcitems = True
                                AlreadyOtherSection = True
                            Else

                                ' Rows after the "Other Procedures" heading print as full numbered
                                ' lines with price, gross, discount and net.
                                If AlreadyOtherSection = True Then
                                    SL_NO = SL_NO + 1
                                    stritems.AppendLine("<tr style='" & PrintTable.ItemRowStyle & "' >")
                                    For Each pfField As PrintField In PrintTable.Fields
                                        If pfField.Visible Then
                                            Select Case pfField.Id
                                                Case "Sl#"
                                                    stritems.AppendLine("<td style='" & pfField.ItemStyle & PrintTable.ItemDefaultCellStyle & "'>" & SL_NO & "</td>")
                                                Case "Description"
                                                    stritems.AppendLine("<td style='" & pfField.ItemStyle & PrintTable.ItemDefaultCellStyle & "' >" & dr("Procedure").ToString().Replace("<", "&lt;").Replace(">", "&gt;") & IIf(Not IsDBNull(dr("SHORT_CODE")), " (" & dr("SHORT_CODE") & ")", "") & "</td>")
                                                Case "SchemeDescription"
                                                    stritems.AppendLine("<td style='" & pfField.ItemStyle & PrintTable.ItemDefaultCellStyle & "'>" & IIf(Not IsDBNull(dr("SCHEME_DESC")), dr("SCHEME_DESC").ToString().Replace("<", "&lt;").Replace(">", "&gt;") & "", dr("Procedure").ToString().Replace("<", "&lt;").Replace(">", "&gt;")) & IIf(Not IsDBNull(dr("SHORT_CODE")), " (" & dr("SHORT_CODE") & ")", "") & IIf(Not IsDBNull(dr("SCHEME_CPTCODE")), " ( CPT : " & dr("SCHEME_CPTCODE") & ")", "") & "</td>")
                                                Case "Qty"
                                                    stritems.AppendLine("<td style='" & pfField.ItemStyle & PrintTable.ItemDefaultCellStyle & "'>" & strQty & "</td>")
                                                Case "UnitPrice"
                                                    stritems.AppendLine("<td style='" & pfField.ItemStyle & PrintTable.ItemDefaultCellStyle & "'>" & FormatNumber(dr("Rate"), decimalCount, , , TriState.False) & "</td>")
                                                Case "Gross"
                                                    If (CDbl(otherdiscount) <= 0) Then
                                                        stritems.AppendLine("<td [DiscountHead]  style='" & pfField.ItemStyle & PrintTable.ItemDefaultCellStyle & "'>" & FormatNumber(grosstot, decimalCount, , , TriState.False) & "</td>")
                                                    Else
                                                        stritems.AppendLine("<td style='" & pfField.ItemStyle & PrintTable.ItemDefaultCellStyle & "'>" & FormatNumber(grosstot, decimalCount, , , TriState.False) & "</td>")
                                                    End If
                                                Case "Discount"
                                                    If (CDbl(otherdiscount) <= 0) Then
                                                        stritems.AppendLine("<td [DiscountHead] style='" & pfField.ItemStyle & PrintTable.ItemDefaultCellStyle & "'>" & FormatNumber(discount, decimalCount, , , TriState.False) & "</td>")
                                                    Else
                                                        stritems.AppendLine("<td style='" & pfField.ItemStyle & PrintTable.ItemDefaultCellStyle & "'>" & FormatNumber(discount, decimalCount, , , TriState.False) & "</td>")
                                                    End If
                                                Case "NetAmount"
                                                    stritems.AppendLine("<td style='" & pfField.ItemStyle & PrintTable.ItemDefaultCellStyle & "'>" & FormatNumber(striNetamt, decimalCount, , , TriState.False) & "</td>")
                                                Case "Tax"
                                                    stritems.AppendLine("<td style='" & pfField.ItemStyle & PrintTable.ItemDefaultCellStyle & "'>" & dr("tax") & "</td>")
                                                Case "Cess"
                                                    stritems.AppendLine("<td style='" & pfField.ItemStyle & PrintTable.ItemDefaultCellStyle & "'>" & FormatNumber(dr("Bdn_Totcess"), decimalCount, , , TriState.False) & "</td>")
                                                Case "TaxAmt"
                                                    stritems.AppendLine("<td style='" & pfField.ItemStyle & PrintTable.ItemDefaultCellStyle & "'>" & FormatNumber(cgstTot, decimalCount, , , TriState.False) & "</td>")
                                                Case "TotalAmt"
                                                    stritems.AppendLine("<td style='" & pfField.ItemStyle & PrintTable.ItemDefaultCellStyle & "'>" & FormatNumber((striNetamt + cgstTot), decimalCount, , , TriState.False) & "</td>")
                                                Case "CGST%"

                                                    stritems.AppendLine("<td style='" & pfField.ItemStyle & PrintTable.ItemDefaultCellStyle & "'>" & FormatNumber(dr("Bdn_Taxsplitper"), 2) & "</td>")
                                                Case "CGSTAmt"

                                                    stritems.AppendLine("<td style='" & pfField.ItemStyle & PrintTable.ItemDefaultCellStyle & "'>" & FormatNumber(cgstamt, decimalCount, , , TriState.False) & "</td>")
                                                Case "SGST%"

                                                    stritems.AppendLine("<td style='" & pfField.ItemStyle & PrintTable.ItemDefaultCellStyle & "'>" & FormatNumber(dr("Bdn_Taxsplitper"), 2) & "</td>")
                                                Case "SGSTAmt"

                                                    stritems.AppendLine("<td style='" & pfField.ItemStyle & PrintTable.ItemDefaultCellStyle & "'>" & FormatNumber(sgst, decimalCount, , , TriState.False) & "</td>")
                                            End Select
                                        End If
                                    Next
                                    stritems.AppendLine("</tr>")
                                Else
                                    ' Package component row: the unit price, gross, discount and
                                    ' net cells are left blank. Only quantity, tax, cess and the
                                    ' tax-based totals are shown, because the package heading row
                                    ' carries the package's price figures.
                                    SL_NO = SL_NO + 1
                                    stritems.AppendLine("<tr style='" & PrintTable.ItemRowStyle & "' >")
                                    For Each pfField As PrintField In PrintTable.Fields
                                        If pfField.Visible Then
                                            Select Case pfField.Id
                                                Case "Sl#"
                                                    stritems.AppendLine("<td style='" & pfField.ItemStyle & PrintTable.ItemDefaultCellStyle & "'>" & SL_NO & "</td>")
                                                Case "Description"
                                                    stritems.AppendLine("<td style='" & pfField.ItemStyle & PrintTable.ItemDefaultCellStyle & "'>" & dr("Procedure").ToString().Replace("<", "&lt;").Replace(">", "&gt;") & IIf(Not IsDBNull(dr("SHORT_CODE")), " (" & dr("SHORT_CODE") & ")", "") & "</td>")
                                                Case "SchemeDescription"
                                                    stritems.AppendLine("<td style='" & pfField.ItemStyle & PrintTable.ItemDefaultCellStyle & "'>" & IIf(Not IsDBNull(dr("SCHEME_DESC")), dr("SCHEME_DESC").ToString().Replace("<", "&lt;").Replace(">", "&gt;") & "", dr("Procedure").ToString().Replace("<", "&lt;").Replace(">", "&gt;")) & IIf(Not IsDBNull(dr("SHORT_CODE")), " (" & dr("SHORT_CODE") & ")", "") & IIf(Not IsDBNull(dr("SCHEME_CPTCODE")), " ( CPT : " & dr("SCHEME_CPTCODE") & ")", "") & "</td>")
                                                Case "Qty"
                                                    stritems.AppendLine("<td style='" & pfField.ItemStyle & PrintTable.ItemDefaultCellStyle & "'>" & strQty & "</td>")
                                                Case "UnitPrice"
                                                    stritems.AppendLine("<td style='" & pfField.ItemStyle & PrintTable.ItemDefaultCellStyle & "'></td>")
                                                Case "Gross"
                                                    If (CDbl(otherdiscount) <= 0) Then
                                                        stritems.AppendLine("<td  [DiscountHead]  style='" & pfField.ItemStyle & PrintTable.ItemDefaultCellStyle & "'></td>")
                                                    Else
                                                        stritems.AppendLine("<td style='" & pfField.ItemStyle & PrintTable.ItemDefaultCellStyle & "'></td>")
                                                    End If
                                                Case "Discount"
                                                    If (CDbl(otherdiscount) <= 0) Then
                                                        stritems.AppendLine("<td  [DiscountHead]  style='" & pfField.ItemStyle & PrintTable.ItemDefaultCellStyle & "'></td>")
                                                    Else
                                                        stritems.AppendLine("<td style='" & pfField.ItemStyle & PrintTable.ItemDefaultCellStyle & "'></td>")
                                                    End If
                                                Case "NetAmount"
                                                    stritems.AppendLine("<td style='" & pfField.ItemStyle & PrintTable.ItemDefaultCellStyle & "'></td>")
                                                Case "Tax"
                                                    stritems.AppendLine("<td style='" & pfField.ItemStyle & PrintTable.ItemDefaultCellStyle & "'>" & dr("tax") & "</td>")
                                                Case "Cess"
                                                    stritems.AppendLine("<td style='" & pfField.ItemStyle & PrintTable.ItemDefaultCellStyle & "'>" & FormatNumber(dr("Bdn_Totcess"), decimalCount, , , TriState.False) & "</td>")
                                                Case "TaxAmt"
                                                    ' Val parses the formatted tax amount, so the row
                                                    ' total becomes a numeric sum rather than a string
                                                    ' concatenation.
                                                    stritems.AppendLine("<td style='" & pfField.ItemStyle & PrintTable.ItemDefaultCellStyle & "'>" & FormatNumber(Val(cgstTot), decimalCount, , , TriState.False) & "</td>")
                                                Case "TotalAmt"
                                                    stritems.AppendLine("<td style='" & pfField.ItemStyle & PrintTable.ItemDefaultCellStyle & "'>" & FormatNumber((striNetamt + Val(cgstTot)), decimalCount, , , TriState.False) & "</td>")
                                                Case "CGST%"

                                                    stritems.AppendLine("<td style='" & pfField.ItemStyle & PrintTable.ItemDefaultCellStyle & "'>" & FormatNumber(dr("Bdn_Taxsplitper"), 2) & "</td>")
                                                Case "CGSTAmt"

                                                    stritems.AppendLine("<td style='" & pfField.ItemStyle & PrintTable.ItemDefaultCellStyle & "'>" & FormatNumber(cgstamt, decimalCount, , , TriState.False) & "</td>")
                                                Case "SGST%"

                                                    stritems.AppendLine("<td style='" & pfField.ItemStyle & PrintTable.ItemDefaultCellStyle & "'>" & FormatNumber(dr("Bdn_Taxsplitper"), 2) & "</td>")
                                                Case "SGSTAmt"

                                                    stritems.AppendLine("<td style='" & pfField.ItemStyle & PrintTable.ItemDefaultCellStyle & "'>" & FormatNumber(sgst, decimalCount, , , TriState.False) & "</td>")
                                            End Select
                                        End If
                                    Next
                                    stritems.AppendLine("</tr>")
                                    ' Marks that a package component has been printed, which stops
                                    ' further package heading rows and allows the "Other
                                    ' Procedures" section to open.
                                    ItemAdded = True

                                End If

                            End If
                        End If
                    End If

                Next

                stritems.AppendLine("<tr style='" & PrintTable.FooterRowStyle & "' >")
                For Each pfField As PrintField In PrintTable.Fields
                    If pfField.Visible Then
                        Select Case pfField.Id
                            Case "UnitPrice"
                                ' The "Total" caption goes in the UnitPrice column, next to the
                                ' summed columns. Sl#, Description, Qty, Tax and the percent
                                ' columns get empty footer cells.
                                stritems.AppendLine("<td style='" & pfField.FooterStyle & PrintTable.FooterDefaultCellStyle & "'>Total</td>")

                            Case "Gross"
                                If (CDbl(otherdiscount) <= 0) Then
                                    ' The footer sums come from the running totals, so they
                                    ' include rows hidden for zero quantity.
                                    stritems.AppendLine("<td [DiscountHead]  style='" & pfField.FooterStyle & PrintTable.FooterDefaultCellStyle & "'>" & FormatNumber(Val(gross), decimalCount, , , TriState.False) & "</td>")
                                Else
                                    stritems.AppendLine("<td style='" & pfField.FooterStyle & PrintTable.FooterDefaultCellStyle & "'>" & FormatNumber(Val(gross), decimalCount, , , TriState.False) & "</td>")
                                End If
                            Case "Discount"
                                If (CDbl(otherdiscount) <= 0) Then
                                    stritems.AppendLine("<td   [DiscountHead]  style='" & pfField.FooterStyle & PrintTable.FooterDefaultCellStyle & "'>" & FormatNumber(Val(otherdiscount), decimalCount, , , TriState.False) & "</td>")
                                Else
                                    stritems.AppendLine("<td style='" & pfField.FooterStyle & PrintTable.FooterDefaultCellStyle & "'>" & FormatNumber(Val(otherdiscount), decimalCount, , , TriState.False) & "</td>")
                                End If
                            Case "NetAmount"
                                stritems.AppendLine("<td style='" & pfField.FooterStyle & PrintTable.FooterDefaultCellStyle & "'>" & FormatNumber(Val(TotNetAmt), decimalCount, , , TriState.False) & "</td>")
                            Case "TaxAmt"
                                stritems.AppendLine("<td style='" & pfField.FooterStyle & PrintTable.FooterDefaultCellStyle & "'>" & FormatNumber(Val(TotalTax), decimalCount, , , TriState.False) & "</td>")
                            Case "Cess"
                                stritems.AppendLine("<td style='" & pfField.FooterStyle & PrintTable.FooterDefaultCellStyle & "'>" & FormatNumber(Val(totcess), decimalCount, , , TriState.False) & "</td>")
                            Case "TotalAmt"
                                ' The footer total is net plus tax and leaves out cess, unlike
                                ' [TotalAmount], which adds cess.
                                stritems.AppendLine("<td style='" & pfField.FooterStyle & PrintTable.FooterDefaultCellStyle & "'>" & FormatNumber((Val(TotNetAmt) + Val(TotalTax)), decimalCount, , , TriState.False) & "</td>")

                            Case "CGSTAmt"
                                ' The CGST and SGST footer cells show the same split totals as
                                ' [cgsttot] and [sgsttot].
                                stritems.AppendLine("<td style='" & pfField.FooterStyle & PrintTable.FooterDefaultCellStyle & "'>" & FormatNumber(totcgst, decimalCount, , , TriState.False) & "</td>")

                            Case "SGSTAmt"
                                stritems.AppendLine("<td style='" & pfField.FooterStyle & PrintTable.FooterDefaultCellStyle & "'>" & FormatNumber(totsgst, decimalCount, , , TriState.False) & "</td>")

                            Case Else
                                stritems.AppendLine("<td style='" & pfField.FooterStyle & PrintTable.FooterDefaultCellStyle & "'></td>")

                        End Select
                    End If
                Next
                stritems.AppendLine("</tr>")
                stritems.AppendLine("        </tbody></table>")
                ' Only a zero or negative bill discount turns the markers into the hideDiscount
                ' class; otherwise they are left in the markup.
                If (CDbl(otherdiscount) <= 0) Then
                    stritems.Replace("[DiscountHead]", "class='hideDiscount'")
                End If
                ' The finished table replaces the [item List] placeholder wherever it occurs in
                ' the template.
                content = content.Replace("[item List]", stritems.ToString())

                ' The default grouping setting is used here, so the summary placeholders may show
                ' grouping separators that the table cells do not.
                content = content.Replace("[Net Amount]", FormatNumber(TotNetAmt, decimalCount, , , TriState.UseDefault))
                Dim hidBillCancel As String = ""
                Dim billtotdisAmt, noninsamt, ClaimAmt, TotalAdvance, totdeduction, totalmarginAmt, Totalpayableamt, Pendingamt, totlareceived, TotalRetractable As Decimal
                If dt.Rows(0).Item("BMC_CACR").ToString() = "C" Then
                    hidBillCancel = dt.Rows(0).Item("NetAmt").ToString()
                ElseIf dt.Rows(0).Item("BMC_CACR").ToString() = "R" Then
                    hidBillCancel = "0.00"
                ElseIf dt.Rows(0).Item("BMC_CACR").ToString() = "M" Then
                    hidBillCancel = "0.00"
                ElseIf dt.Rows(0).Item("BMC_CACR").ToString() = "I" Then
                    hidBillCancel = "0.00"
                ElseIf dt.Rows(0).Item("BMC_CACR").ToString() = "O" Then
                    hidBillCancel = FormatNumber(Convert.ToDouble(dt.Rows(0).Item("NetAmt").ToString()), decimalCount)
                End If
                Dim Refundablepayable As String = "0"
                Dim Refundablecredit As String = "0"
                Dim RefundableCopayment As String = "0"
                Dim RefundablePreAuthamt As String = "0"
                Dim RefundDeductamt As String = "0"
                ' Refund mode loads bill-level refundable amounts. Each one is subtracted from its
                ' matching bill figure below; outside refund mode they stay "0".
                If RefundNewBillPrint Then
                    Dim dtRefundData As New DataTable
                    dtRefundData = bmi.GetRefundDetailsofBill(billslno, Session.Item("HoCode").ToString())
                    If Not IsNothing(dtRefundData) Then
                        If dtRefundData.Rows.Count > 0 Then
                            Refundablepayable = dtRefundData.Rows(0).Item("PATIENTREFUNDABLEAMT")
                            Refundablecredit = dtRefundData.Rows(0).Item("CREDITREFUNDABLEAMT")
                            RefundableCopayment = dtRefundData.Rows(0).Item("COPAYREFUNDABLEAMT")
                            RefundDeductamt = dtRefundData.Rows(0).Item("DEDUCTREFUNDABLEAMT")
                        End If
                    End If
                End If
                TotalRetractable = Convert.ToDouble(Refundablepayable) - (Convert.ToDouble(RefundableCopayment) + Convert.ToDouble(RefundDeductamt))
                Dim totprevmargin As Decimal = 0.0
                billtotdisAmt = 0
                noninsamt = 0
                ClaimAmt = 0
                totalmarginAmt = 0
                Totalpayableamt = 0
                Pendingamt = 0
                totdeduction = 0
                totlareceived = 0
                Dim grosscalculated As String
                Totalpayableamt = dt.Rows(0).Item("RPN_PTPAYABLE").ToString()
                ' Amount the patient still owes. For example, RPN_PTPAYABLE 500 with 120
                ' refundable gives 380. The same value fills [Payable Amount] and, when positive,
                ' the amount in words.
                Pendingamt = Convert.ToDecimal(dt.Rows(0).Item("RPN_PTPAYABLE").ToString()) - Convert.ToDecimal(Refundablepayable)
                ' The claim amount is the bill's credit less any refundable credit. It fills both
                ' [Claimed Amount] and [Claim Amount].
                ClaimAmt = Convert.ToDecimal(dt.Rows(0).Item("BMN_CREDIT").ToString()) - Convert.ToDecimal(Refundablecredit)
                ' Copayment and deduction, each reduced by its refundable part, are added together
                ' for [CopDeduct].
                totalmarginAmt = Convert.ToDecimal(dt.Rows(0).Item("RPN_TOTCOPAYMENT").ToString()) - Convert.ToDecimal(RefundableCopayment)
                TotalAdvance = Convert.ToDecimal(dt.Rows(0).Item("BMN_ADVAMOUNT").ToString())
                totdeduction = Convert.ToDecimal(dt.Rows(0).Item("BMN_TOTDEDUCT").ToString()) - Convert.ToDecimal(RefundDeductamt)

                Dim TotalTaxCharge As Double
                TotalTaxCharge = Val(dt.Rows(0).Item("BMN_TOTTAXCH").ToString())

                ' The non-insured amount is the sum collected in the item loop, not a stored bill
                ' figure.
                noninsamt = OtherItemdisc
                Dim netTotAmt As Decimal = 0
                ' The grand total adds net, tax and cess. For example, net 1000, tax 50 and cess
                ' 10 give 1060 for [TotalAmount].
                netTotAmt = Convert.ToDecimal(TotNetAmt) + Convert.ToDecimal(TotalTax) + Convert.ToDecimal(totcess)

                AccumBillAmount = FormatNumber(netTotAmt.ToString(), decimalCount)


                ' Cash bills always show 0 for the non-insured amount, as do bills with no
                ' positive non-insured sum.
                If noninsamt <= 0 Or dt.Rows(0).Item("BMC_CACR") = "C" Then

                    content = content.Replace("[noninsamt]", FormatNumber(0, decimalCount))
                Else

                    content = content.Replace("[noninsamt]", FormatNumber(noninsamt, decimalCount))
                End If

                content = content.Replace("[CopDeduct]", FormatNumber(totalmarginAmt + totdeduction, decimalCount))
                content = content.Replace("[Claimed Amount]", FormatNumber(ClaimAmt, decimalCount))

                ' The received amount is printed only when positive; zero or negative values print
                ' as "0".
                If dt.Rows(0).Item("Crrecvd") > 0 Then
                    content = content.Replace("[Received Amount]", FormatNumber(dt.Rows(0).Item("Crrecvd"), decimalCount, , , TriState.False))
                Else
                    content = content.Replace("[Received Amount]", "0")
                End If

                ' Gross and discount come from the running totals built in the item loop, so they
                ' match the footer sums.
                content = content.Replace("[gross]", FormatNumber(gross, decimalCount))
                content = content.Replace("[discount]", FormatNumber(otherdiscount, decimalCount))
                content = content.Replace("[Adavnce Amount]", FormatNumber(Convert.ToDouble(dt.Rows(0).Item("BMN_ADVAMOUNT").ToString()), decimalCount))
                content = content.Replace("[Payable Amount]", FormatNumber(Pendingamt.ToString(), decimalCount))
                content = content.Replace("[TotalAmount]", FormatNumber(AccumBillAmount.ToString(), decimalCount))
                ' The print timestamp uses a 12-hour clock with an AM/PM designator, unlike the
                ' 24-hour time in the PDF file name.
                content = content.Replace("[PrintDate]", DateTime.Now.ToString("dd/MM/yyyy hh:mm:ss tt"))

                If dt.Rows.Count > 0 Then

                    ' The outlet description is taken from the bill row; the session OutletCode is
                    ' consulted only when the bill has no rows.
                    content = content.Replace("[Outlet]", dt.Rows(0).Item("OUC_DESC").ToString())
                ElseIf Not IsNothing(Session.Item("OutletCode")) Then
                    content = content.Replace("[Outlet]", Session.Item("OutletCode").ToString())
                End If
                ' [UserName] shows the session user who is printing; [User] shows the user name
                ' stored on the bill.
                content = content.Replace("[UserName]", Session("UserName").ToString())

                content = content.Replace("[User]", dt.Rows(0).Item("Usc_Name").ToString())
                content = content.Replace("[Claim Amount]", FormatNumber(ClaimAmt.ToString(), decimalCount))
                'Code added for counter
                Dim couterName As String = ""
                ' The counter name is looked up from the hidden outlet code field only when that
                ' field has a value.
                If hdoucode.Value <> "" Then
                    couterName = bmi.GetOutlet(hdoucode.Value)
                End If

                ' When the request's Cmodule is "NS", the counter shows the session OutletCode
                ' instead of the looked-up outlet name.
                If Request("Cmodule") = "NS" Then

                    content = content.Replace("[Counter]", Session("OutletCode"))
                Else
                    content = content.Replace("[Counter]", couterName)
                End If

                ' String.Replace is case-sensitive. Only the capitalised word "Rupees" takes the
                ' currency name, and the lowercase [rupees] and [Crupees] placeholders survive for
                ' the amount-in-words text below.
                content = content.Replace("Rupees", strCurrancy)


                'end of counter
                If (Pendingamt > 0) Then
                    ' The payable amount is written out in words using the currency and coin names
                    ' loaded earlier. A zero or negative amount leaves the placeholder empty.
                    Dim words As String = _genFun.NumberToWords(Pendingamt, decimalCount, strCurrancy, strCoinNotation)
                    content = content.Replace("[rupees]", words.ToString() & " ")

                Else
                    content = content.Replace("[rupees]", "")
                End If

                If (ClaimAmt > 0) Then

                    ' A positive claim amount is written both in words and as a formatted figure.
                    Dim Cwords As String = _genFun.NumberToWords(ClaimAmt, decimalCount, strCurrancy, strCoinNotation)
                    content = content.Replace("[Crupees]", Cwords & " ")
                    content = content.Replace("[claimedamount]", FormatNumber(ClaimAmt, decimalCount) & " ")
                Else

                    ' With no claim, the words, the placeholder and the label text are removed,
                    ' and [claimedamount] shows zero.
                    content = content.Replace("Rupees :", "")
                    content = content.Replace("Crupees :", "")
                    content = content.Replace("[Crupees]", "")
                    content = content.Replace("[claimedamount]", FormatNumber(0, decimalCount))
                End If

                'Referral Doctor

                If IsDBNull(dt.Rows(0).Item("RHC_DESC")) And IsDBNull(dt.Rows(0).Item("refDOC_NAME")) Then
                    ' With neither referral hospital nor referral doctor, all referral captions
                    ' and values are cleared. Otherwise each one is filled or cleared on its own.
                    content = content.Replace("[RefDr]", String.Empty)
                    content = content.Replace("[lblReferenceHos]", String.Empty)
                    content = content.Replace("[RefHosp]", String.Empty)

                    content = content.Replace("[lblReferenceDr]", String.Empty)
                    content = content.Replace("[RefDr]", String.Empty)
                Else
                    If Not IsDBNull(dt.Rows(0).Item("RHC_DESC")) Then
                        content = content.Replace("[lblReferenceHos]", "Ref Hospital")
                        content = content.Replace("[RefHosp]", dt.Rows(0).Item("RHC_DESC").ToString())
                    Else
                        content = content.Replace("[lblReferenceHos]", "")
                        content = content.Replace("[RefHosp]", "")
                    End If
                    If Not IsDBNull(dt.Rows(0).Item("refDOC_NAME")) Then
                        content = content.Replace("[lblReferenceDr]", "Ref Doctor")
                        content = content.Replace("[RefDr]", dt.Rows(0).Item("refDOC_NAME").ToString())

                    Else
                        content = content.Replace("[lblReferenceDr]", "")
                        content = content.Replace("[RefDr]", "")

                    End If

                End If

                Dim gstin As String = ""
                ' The customer's GSTIN, empty when null, is printed only on GST-enabled hospitals.
                If Not IsDBNull(dt.Rows(0).Item("CUC_GSTIN")) Then
                    gstin = dt.Rows(0).Item("CUC_GSTIN")
                End If
                ' Any GST flag other than "N" shows the registration numbers, tax and cess totals
                ' and their captions. With "N", the captions are blanked and the amounts print as
                ' "0".
                If GSTYN <> "N" Then
                    ' GSTYN can differ from "N" only after a configuration row was read, so this
                    ' check always passes inside the GST branch.
                    If dtCon.Rows.Count <> 0 Then
                        If Not IsDBNull(dtCon.Rows(0).Item("MHC_GSTIN")) Then
                            content = content.Replace("[lblvatregno]", "VAT Registration Number")
                            content = content.Replace("[vatregno]", dtCon.Rows(0).Item("MHC_GSTIN").ToString())
                        Else
                            content = content.Replace("[lblvatregno]", "")
                            content = content.Replace("[vatregno]", "")
                        End If
                    End If
                    If gstin.Trim.Length > 0 Then
                        content = content.Replace("[lblcusvatregno]", "Customer VAT Registration Number")
                        content = content.Replace("[cusvatregno]", gstin)
                    Else
                        content = content.Replace("[lblcusvatregno]", "")
                        content = content.Replace("[cusvatregno]", "")

                    End If
                    ' [TotalTax] and [cessamt] show the sums built in the item loop, net of any
                    ' refunded tax and cess.
                    content = content.Replace("[TotalTax]", FormatNumber(TotalTax, decimalCount))
                    content = content.Replace("[TaxAmountlbl]", "Tax Amount")
                    content = content.Replace("[cessamt]", FormatNumber(totcess, decimalCount))
                    content = content.Replace("[cess]", "Cess Amount")

                Else
                    content = content.Replace("[lblcusvatregno]", "")
                    content = content.Replace("[cusvatregno]", "")
                    content = content.Replace("[lblvatregno]", "")
                    content = content.Replace("[vatregno]", "")
                    content = content.Replace("[TaxAmountlbl]", "")
                    content = content.Replace("[TotalTax]", "0")
                    content = content.Replace("[cess]", "")
                    content = content.Replace("[cessamt]", "0")

                End If
                ' The CGST and SGST split totals appear only when the flag is exactly "Y". Other
                ' non-"N" values still show the overall tax but print the split totals as "0".
                If GSTYN = "Y" Then
                    content = content.Replace("[cgst]", "Cgst Total")
                    content = content.Replace("[cgsttot]", FormatNumber(totcgst, decimalCount))
                    content = content.Replace("[sgst]", "Sgst Total")
                    content = content.Replace("[sgsttot]", FormatNumber(totsgst, decimalCount))
                Else
                    content = content.Replace("[cgst]", "")
                    content = content.Replace("[cgsttot]", "0")
                    content = content.Replace("[sgst]", "")
                    content = content.Replace("[sgsttot]", "0")

                End If
                Dim BalancePayable As Decimal = 0
                If dt.Rows(0).Item("BMC_CACR").ToString() = "O" Then
                    ' For O bills, the settled amount is arnamount, and the pending amount is what
                    ' the patient owes beyond it, never below zero. For example, payable 500 with
                    ' 300 settled gives 200, or 150 in refund mode with 50 refundable.
                    content = content.Replace("[Settled Amount]", FormatNumber(Convert.ToDecimal(dt.Rows(0).Item("arnamount").ToString()), decimalCount))
                    If Convert.ToDouble(dt.Rows(0).Item("RPN_PTPAYABLE").ToString()) < Convert.ToDouble(dt.Rows(0).Item("arnamount").ToString()) Then

                        ' FormatNumber returns text, which is converted back to a Decimal 0 here.
                        BalancePayable = FormatNumber(0, decimalCount)
                    Else
                        BalancePayable = Convert.ToDouble(dt.Rows(0).Item("RPN_PTPAYABLE").ToString()) - Convert.ToDouble(dt.Rows(0).Item("arnamount").ToString())
                    End If
                    If RefundNewBillPrint Then
                        content = content.Replace("[Pending Amount]", FormatNumber(BalancePayable - CDec(Refundablepayable), decimalCount))
                    Else
                        content = content.Replace("[Pending Amount]", FormatNumber(BalancePayable, decimalCount))
                    End If
                Else
                    ' For every bill type other than O, the settled and pending amounts both print
                    ' "0".
                    content = content.Replace("[Settled Amount]", "0")
                    content = content.Replace("[Pending Amount]", "0")
                End If

                ' The hospital code printed on the bill comes from the session, not from the bill
                ' row.
                content = content.Replace("[Mh_Code]", Session.Item("HoCode").ToString())
                ' Remarks are printed with a "Remarks:" prefix; a null value removes the
                ' placeholder.
                If Not IsDBNull(dt.Rows(0).Item("Bmc_Remarks")) Then
                    content = content.Replace("[Remarks]", "Remarks:" & dt.Rows(0).Item("Bmc_Remarks").ToString())
                Else
                    content = content.Replace("[Remarks]", String.Empty)
                End If
                ' The payment split is built only when the template contains this marker after its
                ' first character. A marker at position 0 is not recognised.
                If content.IndexOf("<!--[PaymentSplit]-->") > 0 Then
                    Dim paymentsplitlist As String = ""
                    Dim dtpayment As New DataTable
                    Dim paymentSplit As String = ""
                    dtpayment = bmi.GetPaymentModewiseAmount(billslno)
                    If dtpayment.Rows.Count > 0 Then
                        ' And binds tighter than Or, so the second group reads: cash, or a
                        ' BP_code, or (a Bkc_code with a positive card amount). Under Option
                        ' Strict Off, Val(card) joins the Boolean through a numeric Or. A bill
                        ' paid only in cash with no codes gets no table.
                        If (Val(dtpayment.Rows(0).Item("Bank").ToString()) + Val(dtpayment.Rows(0).Item("credit").ToString()) + Val(dtpayment.Rows(0).Item("cheque").ToString()) > 0 Or Val(dtpayment.Rows(0).Item("card").ToString())) _
                           AndAlso (Val(dtpayment.Rows(0).Item("cash").ToString()) > 0 Or dtpayment.Rows(0).Item("BP_code").ToString() <> "" Or dtpayment.Rows(0).Item("Bkc_code").ToString() <> "" And Val(dtpayment.Rows(0).Item("card").ToString()) > 0) Then
                            paymentSplit = "<table id='tblpayslitup' cellspacing='0' cellpadding='2'>"

                            ' Each payment mode adds a table row and a name to paymentsplitlist,
                            ' comma-separated. For example, cash 200 and a card payment whose
                            ' BPC_PAYTYPES reads "Card" give "Cash,Card".
                            If Val(dtpayment.Rows(0).Item("cash").ToString()) > 0 Then

                                paymentSplit = paymentSplit & "<tr>"
                                paymentSplit = paymentSplit & "<td>Cash</td>"
                                paymentSplit = paymentSplit & "<td>" & FormatNumber(Val(dtpayment.Rows(0).Item("cash").ToString()), decimalCount) & "</td>"
                                paymentSplit = paymentSplit & "</tr>"
                                paymentsplitlist = paymentsplitlist & "Cash"

                            End If
                            If dtpayment.Rows(0).Item("BP_code").ToString() <> "" Then


                                ' Bank, credit and cheque amounts print as one row. Its label is
                                ' the bank description, or the pay-type name when the description
                                ' is empty.
                                If Val(dtpayment.Rows(0).Item("Bank").ToString()) + Val(dtpayment.Rows(0).Item("credit").ToString()) + Val(dtpayment.Rows(0).Item("cheque").ToString()) > 0 Then
                                    paymentSplit = paymentSplit & "<tr>"
                                    paymentSplit = paymentSplit & "<td>" & IIf(dtpayment.Rows(0).Item("BKC_DESC").ToString() = "", dtpayment.Rows(0).Item("BPC_PAYTYPES").ToString(), dtpayment.Rows(0).Item("BKC_DESC").ToString()) & "</td>"
                                    paymentSplit = paymentSplit & "<td>" & FormatNumber(Val(dtpayment.Rows(0).Item("Bank").ToString()) + Val(dtpayment.Rows(0).Item("credit").ToString()) + Val(dtpayment.Rows(0).Item("cheque").ToString()), decimalCount) & "</td>"
                                    paymentSplit = paymentSplit & "</tr>"
                                    If paymentsplitlist <> "" Then
                                        paymentsplitlist = paymentsplitlist & ","
                                    End If
                                    paymentsplitlist = paymentsplitlist & IIf(dtpayment.Rows(0).Item("BKC_DESC").ToString() = "", dtpayment.Rows(0).Item("BPC_PAYTYPES").ToString(), dtpayment.Rows(0).Item("BKC_DESC").ToString())
                                End If
                            End If

                            ' The card row is labelled with the pay-type name and needs both a
                            ' Bkc_code and a positive card amount.
                            If dtpayment.Rows(0).Item("Bkc_code").ToString() <> "" And Val(dtpayment.Rows(0).Item("card").ToString()) > 0 Then

                                paymentSplit = paymentSplit & "<tr>"
                                paymentSplit = paymentSplit & "<td>" & dtpayment.Rows(0).Item("BPC_PAYTYPES").ToString() & "</td>"
                                paymentSplit = paymentSplit & "<td>" & FormatNumber(Val(dtpayment.Rows(0).Item("card").ToString()), decimalCount) & "</td>"
                                paymentSplit = paymentSplit & "</tr>"
                                If paymentsplitlist <> "" Then
                                    paymentsplitlist = paymentsplitlist & ","
                                End If
                                paymentsplitlist = paymentsplitlist & dtpayment.Rows(0).Item("BPC_PAYTYPES").ToString()
                            End If
                            paymentSplit = paymentSplit & "</table>"
                        End If
                        ' If the condition failed, paymentSplit is still empty, so the table
                        ' placeholder is cleared while the comma-separated list stays empty too.
                        content = content.Replace("[PaySplitTable]", paymentSplit)
                        content = content.Replace("[PaySplit]", paymentsplitlist)
                    Else
                        content = content.Replace("[PaySplitTable]", "")
                        content = content.Replace("[PaySplit]", "")
                    End If
                Else
                    content = content.Replace("[PaySplitTable]", "")
                    content = content.Replace("[PaySplit]", "")
                End If

                Dim objpdfgen As New PDFGenerator

                ' The fully filled HTML, with every placeholder replaced above, is the only input
                ' to the PDF generator.
                objpdfgen.SourceHtmlString = content


                ' The download name carries a 24-hour timestamp. The inline disposition asks the
                ' browser to show the PDF rather than save it.
                Dim strPDFFileName As String = "Bill_" & DateTime.Now.ToString("dd_MM_yy_HH_mm_ss") & ".pdf"
                Response.ContentType = "application/pdf"
                Response.AddHeader("content-disposition", "inline;filename=" & strPDFFileName)
                Response.Write(objpdfgen.GeneratePdfDocument(True))

                ' Generator errors do not stop the request. The error text and the whole HTML
                ' source are written to the log file, and the print count is still raised.
                If objpdfgen.ErrorString <> "" Then
                    _genFun.AddToLogFile("PrintBill ; Method Name : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & ", Exception Name: " & objpdfgen.ErrorString, Nothing, "", "")
                    _genFun.AddToLogFile("PrintBill ; Method Name : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & ", Html Content: " & content, Nothing, "", "")
                End If

                objpdfgen.DebugMode = False


                Dim Processcount As Integer
                ' The count is read again and raised by one after output, so the next print of
                ' this bill sees a higher value in the duplicate check.
                Processcount = bmi.GetPrintCount(billslno)
                bmi.UpdateBillForPrint(billslno, Processcount + 1)


            End If


        Catch ex As Exception
            ' Any failure in the method is logged with the request's raw URL and then swallowed,
            ' so the caller sees no exception. The print count is raised only if execution reached
            ' the update step before the failure.
            _genFun.AddToLogFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub

End Class
