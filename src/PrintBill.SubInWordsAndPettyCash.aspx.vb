' Turns a whole number into words, counts bill prints and builds a printable petty-cash voucher
' for a billing page. GetSubInWords splits the number's digit string into a last pair, a hundreds
' digit, then thousand, lakh, crore and billion groups, and joins the text from GetTwenty and
' GetTens with a label for each group. The print button handler reads the bill key from the
' hfbmcslno hidden field and writes back a print count one higher than the stored one.
' PrintPettyCash loads an HTML template from disk and fills its bracketed placeholders from the
' petty-cash rows and a generated item table. It then places the result in PrintAreaDiv. Both
' routines catch their exceptions and send them to _genFun.AddToLogFile instead of rethrowing.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.SqlDbType
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.IO
Imports System.Text
Imports Cylaza.Mediware.CAS.Domain
Imports System.Web.UI.HtmlControls
Partial Class Billing_PrintBill
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Number of decimal places for the amounts in the petty-cash print. Convert.ToInt32 rounds
    ''' this Decimal to the whole-number precision that FormatNumber takes.
    ''' </summary>
    Dim decimalCount As Decimal
    ''' <summary>
    ''' Hidden input holding the bill key for btPrint_ServerClick. An empty value makes that handler
    ''' skip the print-count update.
    ''' </summary>
    Protected WithEvents hfbmcslno As HtmlInputHidden
    ''' <summary>
    ''' Builds the words group by group, left to right, and the digit count picks the group layout.
    ''' For example, 12345 has five digits: "12" gives GetTens(12) plus " Thousand ", "3" gives
    ''' GetTens(3) plus " Hundred ", and "45" gives GetTwenty(4), a space and GetTens(5). After that
    ''' the closing suffix is added.
    ''' </summary>
    Function GetSubInWords(ByVal num As Long) As String
        ' A statement that raises an error is skipped and execution goes on with the next one. The
        ' function therefore returns whatever ch holds at that point instead of throwing.
        On Error Resume Next
        ' amt only carries the digit string of num, and ch collects the words.
        Dim amt As New TextBox, ch As String = "", tens As String = ""
        amt.Text = num.ToString
        Dim i As Long
        ' The branch is chosen by the length of the digit string, and a negative number's minus
        ' sign counts toward that length. A string of 12 or more characters matches no branch, so
        ' the result stays empty.
        If Len(amt.Text) = 11 Then

            ' Every group below follows the same pattern. A value of 20 or more is split into its
            ' tens digit for GetTwenty and its units digit for GetTens. A value from 1 to 19 goes
            ' to GetTens whole, and zero adds nothing, not even its label. For example, "07"
            ' parses to 7, which gives GetTens(7) followed by the label.
            i = CLng(Mid$(amt.Text, 1, 2)) : tens = ""
            If i >= 20 Then
                ch = ch & GetTwenty(i \ 10)
                ch = String.Concat(ch, " ", GetTens(i Mod 10))
                ch = ch & " Billion "
            ElseIf i > 0 Then
                ch = ch & GetTens(i)
                ch = ch & " Billion "
            End If

            i = CLng(Mid$(amt.Text, 3, 2)) : tens = ""
            If i >= 20 Then
                ch = ch & GetTwenty(i \ 10)
                ch = String.Concat(ch, " ", GetTens(i Mod 10))
                ch = ch & " Crores "
            ElseIf i > 0 Then
                ch = ch & GetTens(i)
                ch = ch & " Crores "
            End If

            i = CLng(Mid$(amt.Text, 5, 2)) : tens = ""
            If i >= 20 Then
                ch = ch & GetTwenty(i \ 10)
                ch = String.Concat(ch, " ", GetTens(i Mod 10))
                ch = ch & " Lakhs "
            ElseIf i > 0 Then
                ch = ch & GetTens(i)
                ch = ch & " Lakhs "
            End If

            i = CLng(Mid$(amt.Text, 7, 2)) : tens = ""
            If i >= 20 Then
                ch = ch & GetTwenty(i \ 10)
                ch = String.Concat(ch, " ", GetTens(i Mod 10))
                ch = ch & " Thousand "
            ElseIf i > 0 Then
                ch = ch & GetTens(i)
                ch = ch & " Thousand "
            End If

            ' The hundreds position is a single digit, so it never reaches 20 and only the second
            ' branch can add text here.
            i = CLng(Mid$(amt.Text, 9, 1)) : tens = ""
            If i >= 20 Then
                ch = ch & GetTwenty(i \ 10)
                ch = String.Concat(ch, " ", GetTens(i Mod 10))
                ch = ch & " Hundred "
            ElseIf i > 0 Then
                ch = ch & GetTens(i)
                ch = ch & " Hundred "
            End If

            ' The last two digits get no group label of their own.
            i = CLng(Mid$(amt.Text, 10, 2)) : tens = ""
            If i >= 20 Then
                ch = ch & GetTwenty(i \ 10)
                ch = String.Concat(ch, " ", GetTens(i Mod 10))
            ElseIf i > 0 Then
                ch = ch & GetTens(i)
            End If
            ' This suffix is added after the last pair in every length branch, whatever that
            ' pair's value.
            ch = ch & " Billions And "

        End If
        If Len(amt.Text) = 10 Then

            ' With ten digits the leading billion group is one digit. Every later group therefore
            ' starts one position earlier than in the eleven-digit layout.
            i = CLng(Mid$(amt.Text, 1, 1)) : tens = ""
            If i >= 20 Then
                ch = ch & GetTwenty(i \ 10)
                ch = String.Concat(ch, " ", GetTens(i Mod 10))
                ch = ch & " Billion "
            ElseIf i > 0 Then
                ch = ch & GetTens(i)
                ch = ch & " Billion "
            End If

            i = CLng(Mid$(amt.Text, 2, 2)) : tens = ""
            If i >= 20 Then
                ch = ch & GetTwenty(i \ 10)
                ch = String.Concat(ch, " ", GetTens(i Mod 10))
                ch = ch & " Crores "
            ElseIf i > 0 Then
                ch = ch & GetTens(i)
                ch = ch & " Crores "
            End If

            i = CLng(Mid$(amt.Text, 4, 2)) : tens = ""
            If i >= 20 Then
                ch = ch & GetTwenty(i \ 10)
                ch = String.Concat(ch, " ", GetTens(i Mod 10))
                ch = ch & " Lakhs "
            ElseIf i > 0 Then
                ch = ch & GetTens(i)
                ch = ch & " Lakhs "
            End If

            i = CLng(Mid$(amt.Text, 6, 2)) : tens = ""
            If i >= 20 Then
                ch = ch & GetTwenty(i \ 10)
                ch = String.Concat(ch, " ", GetTens(i Mod 10))
                ch = ch & " Thousand "
            ElseIf i > 0 Then
                ch = ch & GetTens(i)
                ch = ch & " Thousand "
            End If

            i = CLng(Mid$(amt.Text, 8, 1)) : tens = ""
            If i >= 20 Then
                ch = ch & GetTwenty(i \ 10)
                ch = String.Concat(ch, " ", GetTens(i Mod 10))
                ch = ch & " Hundred "
            ElseIf i > 0 Then
                ch = ch & GetTens(i)
                ch = ch & " Hundred "
            End If

            i = CLng(Mid$(amt.Text, 9, 2)) : tens = ""
            If i >= 20 Then
                ch = ch & GetTwenty(i \ 10)
                ch = String.Concat(ch, " ", GetTens(i Mod 10))
            ElseIf i > 0 Then
                ch = ch & GetTens(i)
            End If
            ch = ch & " Billions And "

        End If


        ' From nine digits down there is no billion group, and the first two digits form the crore
        ' group.
        If Len(amt.Text) = 9 Then

            i = CLng(Mid$(amt.Text, 1, 2)) : tens = ""
            If i >= 20 Then
                ch = ch & GetTwenty(i \ 10)
                ch = String.Concat(ch, " ", GetTens(i Mod 10))
                ch = ch & " Crores "
            ElseIf i > 0 Then
                ch = ch & GetTens(i)
                ch = ch & " Crores "
            End If

            i = CLng(Mid$(amt.Text, 3, 2)) : tens = ""
            If i >= 20 Then
                ch = ch & GetTwenty(i \ 10)
                ch = String.Concat(ch, " ", GetTens(i Mod 10))
                ch = ch & " Lakhs "
            ElseIf i > 0 Then
                ch = ch & GetTens(i)
                ch = ch & " Lakhs "
            End If

            i = CLng(Mid$(amt.Text, 5, 2)) : tens = ""
            If i >= 20 Then
                ch = ch & GetTwenty(i \ 10)
                ch = String.Concat(ch, " ", GetTens(i Mod 10))
                ch = ch & " Thousand "
            ElseIf i > 0 Then
                ch = ch & GetTens(i)
                ch = ch & " Thousand "
            End If

            i = CLng(Mid$(amt.Text, 7, 1)) : tens = ""
            If i >= 20 Then
                ch = ch & GetTwenty(i \ 10)
                ch = String.Concat(ch, " ", GetTens(i Mod 10))
                ch = ch & " Hundred "
            ElseIf i > 0 Then
                ch = ch & GetTens(i)
                ch = ch & " Hundred "
            End If

            i = CLng(Mid$(amt.Text, 8, 2)) : tens = ""
            If i >= 20 Then
                ch = ch & GetTwenty(i \ 10)
                ch = String.Concat(ch, " ", GetTens(i Mod 10))
            ElseIf i > 0 Then
                ch = ch & GetTens(i)
            End If
            ch = ch & " Billions And "

        End If
        ' From eight digits down, the lakh group is labelled " Lakh " rather than " Lakhs ". Here
        ' the crore group is the single leading digit.
        If Len(amt.Text) = 8 Then

            i = CLng(Mid$(amt.Text, 1, 1)) : tens = ""
            If i >= 20 Then
                ch = ch & GetTwenty(i \ 10)
                ch = String.Concat(ch, " ", GetTens(i Mod 10))
                ch = ch & " Crores "
            ElseIf i > 0 Then
                ch = ch & GetTens(i)
                ch = ch & " Crores "
            End If

            i = CLng(Mid$(amt.Text, 2, 2)) : tens = ""
            If i >= 20 Then
                ch = ch & GetTwenty(i \ 10)
                ch = String.Concat(ch, " ", GetTens(i Mod 10))
                ch = ch & " Lakh "
            ElseIf i > 0 Then
                ch = ch & GetTens(i)
                ch = ch & " Lakh "
            End If

            i = CLng(Mid$(amt.Text, 4, 2)) : tens = ""
            If i >= 20 Then
                ch = ch & GetTwenty(i \ 10)
                ch = String.Concat(ch, " ", GetTens(i Mod 10))
                ch = ch & " Thousand "
            ElseIf i > 0 Then
                ch = ch & GetTens(i)
                ch = ch & " Thousand "
            End If

            i = CLng(Mid$(amt.Text, 6, 1)) : tens = ""
            If i >= 20 Then
                ch = ch & GetTwenty(i \ 10)
                ch = String.Concat(ch, " ", GetTens(i Mod 10))
                ch = ch & " Hundred "
            ElseIf i > 0 Then
                ch = ch & GetTens(i)
                ch = ch & " Hundred "
            End If

            i = CLng(Mid$(amt.Text, 7, 2)) : tens = ""
            If i >= 20 Then
                ch = ch & GetTwenty(i \ 10)
                ch = String.Concat(ch, " ", GetTens(i Mod 10))
            ElseIf i > 0 Then
                ch = ch & GetTens(i)
            End If
            ch = ch & " Billions And "

        End If

        ' Seven digits start with a two-digit lakh group at positions 1 and 2.
        If Len(amt.Text) = 7 Then

            i = CLng(Mid$(amt.Text, 1, 2)) : tens = ""
            If i >= 20 Then
                ch = ch & GetTwenty(i \ 10)
                ch = String.Concat(ch, " ", GetTens(i Mod 10))
                ch = ch & " Lakh "
            ElseIf i > 0 Then
                ch = ch & GetTens(i)
                ch = ch & " Lakh "
            End If

            i = CLng(Mid$(amt.Text, 3, 2)) : tens = ""
            If i >= 20 Then
                ch = ch & GetTwenty(i \ 10)
                ch = String.Concat(ch, " ", GetTens(i Mod 10))
                ch = ch & " Thousand "
            ElseIf i > 0 Then
                ch = ch & GetTens(i)
                ch = ch & " Thousand "
            End If

            i = CLng(Mid$(amt.Text, 5, 1)) : tens = ""
            If i >= 20 Then
                ch = ch & GetTwenty(i \ 10)
                ch = String.Concat(ch, " ", GetTens(i Mod 10))
                ch = ch & " Hundred "
            ElseIf i > 0 Then
                ch = ch & GetTens(i)
                ch = ch & " Hundred "
            End If

            i = CLng(Mid$(amt.Text, 6, 2)) : tens = ""
            If i >= 20 Then
                ch = ch & GetTwenty(i \ 10)
                ch = String.Concat(ch, " ", GetTens(i Mod 10))
            ElseIf i > 0 Then
                ch = ch & GetTens(i)
            End If
            ch = ch & " Billions And "

        End If
        ' Six digits start with a single lakh digit, so the thousand pair moves to positions 2 and
        ' 3.
        If Len(amt.Text) = 6 Then

            i = CLng(Mid$(amt.Text, 1, 1)) : tens = ""
            If i >= 20 Then
                ch = ch & GetTwenty(i \ 10)
                ch = String.Concat(ch, " ", GetTens(i Mod 10))
                ch = ch & " Lakh "
            ElseIf i > 0 Then
                ch = ch & GetTens(i)
                ch = ch & " Lakh "
            End If

            i = CLng(Mid$(amt.Text, 2, 2)) : tens = ""
            If i >= 20 Then
                ch = ch & GetTwenty(i \ 10)
                ch = String.Concat(ch, " ", GetTens(i Mod 10))
                ch = ch & " Thousand "
            ElseIf i > 0 Then
                ch = ch & GetTens(i)
                ch = ch & " Thousand "
            End If

            i = CLng(Mid$(amt.Text, 4, 1)) : tens = ""
            If i >= 20 Then
                ch = ch & GetTwenty(i \ 10)
                ch = String.Concat(ch, " ", GetTens(i Mod 10))
                ch = ch & " Hundred "
            ElseIf i > 0 Then
                ch = ch & GetTens(i)
                ch = ch & " Hundred "
            End If

            i = CLng(Mid$(amt.Text, 5, 2)) : tens = ""
            If i >= 20 Then
                ch = ch & GetTwenty(i \ 10)
                ch = String.Concat(ch, " ", GetTens(i Mod 10))
            ElseIf i > 0 Then
                ch = ch & GetTens(i)
            End If
            ch = ch & " Billions And "

        End If
        ' Five digits start with a two-digit thousand group. This is the layout traced above for
        ' 12345.
        If Len(amt.Text) = 5 Then

            i = CLng(Mid$(amt.Text, 1, 2)) : tens = ""
            If i >= 20 Then
                ch = ch & GetTwenty(i \ 10)
                ch = String.Concat(ch, " ", GetTens(i Mod 10))
                ch = ch & " Thousand "
            ElseIf i > 0 Then
                ch = ch & GetTens(i)
                ch = ch & " Thousand "
            End If

            i = CLng(Mid$(amt.Text, 3, 1)) : tens = ""
            If i >= 20 Then
                ch = ch & GetTwenty(i \ 10)
                ch = String.Concat(ch, " ", GetTens(i Mod 10))
                ch = ch & " Hundred "
            ElseIf i > 0 Then
                ch = ch & GetTens(i)
                ch = ch & " Hundred "
            End If

            i = CLng(Mid$(amt.Text, 4, 2)) : tens = ""
            If i >= 20 Then
                ch = ch & GetTwenty(i \ 10)
                ch = String.Concat(ch, " ", GetTens(i Mod 10))
            ElseIf i > 0 Then
                ch = ch & GetTens(i)
            End If
            ch = ch & " Billions And "

        End If
        ' Leading zeros inside a group disappear when parsed. For 1005, the hundreds digit is 0
        ' and is skipped, and "05" parses to 5, which goes to GetTens.
        If Len(amt.Text) = 4 Then

            i = CLng(Mid$(amt.Text, 1, 1)) : tens = ""
            If i >= 20 Then
                ch = ch & GetTwenty(i \ 10)
                ch = String.Concat(ch, " ", GetTens(i Mod 10))
                ch = ch & " Thousand "
            ElseIf i > 0 Then
                ch = ch & GetTens(i)
                ch = ch & " Thousand "
            End If

            i = CLng(Mid$(amt.Text, 2, 1)) : tens = ""
            If i >= 20 Then
                ch = ch & GetTwenty(i \ 10)
                ch = String.Concat(ch, " ", GetTens(i Mod 10))
                ch = ch & " Hundred "
            ElseIf i > 0 Then
                ch = ch & GetTens(i)
                ch = ch & " Hundred "
            End If

            i = CLng(Mid$(amt.Text, 3, 2)) : tens = ""
            If i >= 20 Then
                ch = ch & GetTwenty(i \ 10)
                ch = String.Concat(ch, " ", GetTens(i Mod 10))
            ElseIf i > 0 Then
                ch = ch & GetTens(i)
            End If
            ch = ch & " Billions And "

        End If

        ' Three digits give only a hundreds digit and the final pair.
        If Len(amt.Text) = 3 Then

            i = CLng(Mid$(amt.Text, 1, 1)) : tens = ""
            If i >= 20 Then
                ch = ch & GetTwenty(i \ 10)
                ch = String.Concat(ch, " ", GetTens(i Mod 10))
                ch = ch & " Hundred "
            ElseIf i > 0 Then
                ch = ch & GetTens(i)
                ch = ch & " Hundred "
            End If

            i = CLng(Mid$(amt.Text, 2, 2)) : tens = ""
            If i >= 20 Then
                ch = ch & GetTwenty(i \ 10)
                ch = String.Concat(ch, " ", GetTens(i Mod 10))
            ElseIf i > 0 Then
                ch = ch & GetTens(i)
            End If
            ch = ch & " Billions And "

        End If


        ' Mid$ asks for two characters but returns only what exists, so one expression serves both
        ' lengths. For 0, i is 0 and only the suffix is added.
        If Len(amt.Text) = 2 Or Len(amt.Text) = 1 Then
            i = CLng(Mid$(amt.Text, 1, 2)) : tens = ""
            If i >= 20 Then
                ch = ch & GetTwenty(i \ 10)
                ch = String.Concat(ch, " ", GetTens(i Mod 10))
            ElseIf i > 0 Then
                ch = ch & GetTens(i)
            End If
            ch = ch & " Billions And "
        End If

        If Len(amt.Text) = 0 Then ch = ""

        Return ch

    End Function

    ''' <summary>
    ''' Runs on the print button's server click and raises the stored print count for the bill in
    ''' hfbmcslno.
    ''' </summary>
    Protected Sub btPrint_ServerClick(sender As Object, e As System.EventArgs) Handles btPrint.ServerClick
        Try

            If hfbmcslno.Value <> "" Then
                Dim objBillingBLL As New BillingBLL
                Dim strBillCslNo As String
                Dim iPrintCount As Integer = 0
                strBillCslNo = hfbmcslno.Value
                ' The count is read first and then written back with one added. For example, a
                ' stored 2 becomes 3.
                iPrintCount = objBillingBLL.GetPrintCount(strBillCslNo)
                iPrintCount += 1
                objBillingBLL.UpdateBillForPrint(strBillCslNo, iPrintCount)
            End If

        Catch ex As Exception
            ' The exception is logged with the method name, its message and the raw request URL,
            ' and then swallowed, so the click completes without an error page.
            _genFun.AddToLogFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Loads the voucher template, replaces its placeholders with values from the first returned
    ''' row, and injects an item table built from every row. Nothing reaches PrintAreaDiv unless at
    ''' least one row comes back and every step up to the final assignment succeeds.
    ''' </summary>
    Private Sub PrintPettyCash(pccslno As String)
        Dim dtinfo As New DataTable()
        Dim strHTML As String = ""
        Dim sb As StringBuilder
        Dim objBillPettyBLL As BillPettyCashBLL
        Dim dtotal As Double
        Dim i As Integer = 0
        objBillPettyBLL = New BillPettyCashBLL
        sb = New StringBuilder
        dtotal = 0
        sb.Append("")
        Try

            spTitle.InnerText = ""
            ' The template is read from the Html folder under the application root. If the file is
            ' missing, OpenText throws, the catch below logs it, and PrintAreaDiv is left
            ' unchanged.
            Dim strPath As String = Server.MapPath("~") & "\Html\"
            Dim file As New FileInfo(strPath & "OPPettyCash.htm")
            Dim sr As StreamReader = file.OpenText()
            ' The whole template is HTML-decoded before any placeholder is replaced.
            ' Entity-encoded markup in the file therefore becomes real markup in the output.
            strHTML = Server.HtmlDecode(sr.ReadToEnd())
            sr.Close()
            _genFun.HospitalInformation(strHTML, "")
            dtinfo = objBillPettyBLL.BillPettyCashPrint(pccslno)
            Dim strPaymentType As String = "PAYMENT"
            ' With no rows, every placeholder stays in the template and the print area is not
            ' touched. Only spTitle has been cleared at this point.
            If dtinfo.Rows.Count > 0 Then
                ' Header values come from the first row only. [Ptype] gets cashtype as stored, and
                ' [Type] gets the trimmed, upper-case form held here.
                strPaymentType = dtinfo.Rows(0).Item("cashtype").ToString().Trim().ToUpper()
                strHTML = strHTML.Replace("[pettycashno]", Server.HtmlEncode(dtinfo.Rows(0).Item("PC_NO").ToString()))

                ' CDate parses the text under the current culture. The date is then rewritten in a
                ' fixed day/month/year form with two-digit day and month, whatever culture the
                ' server uses.
                strHTML = strHTML.Replace("[date]", CDate(dtinfo.Rows(0).Item("PCD_DATE").ToString()).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture))
                strHTML = strHTML.Replace("[Ptype]", Server.HtmlEncode(dtinfo.Rows(0).Item("cashtype").ToString()))
                ' Only the exact value "C" marks the voucher as cancelled. Any other value,
                ' including lower-case "c", leaves the placeholder empty.
                strHTML = strHTML.Replace("[Cancel]", IIf(dtinfo.Rows(0).Item("PCC_CANCEL").ToString() = "C", "(Cancelled)", ""))

                ' The item table is built in sb and injected into the [item List] placeholder once
                ' the loop ends.
                sb.AppendLine("        <table id='tblproList' style='width:80%;margin-left: 8%;'>")
                sb.AppendLine("    <thead>")
                sb.AppendLine("      <tr style='background-color :#4FCDFF ;height:20px;' >")
                sb.AppendLine("        <th align='left' style='width:2px;color:white;padding-top: .5em; padding-bottom: .5em;'>" & "Sl#" & "</th>")
                sb.AppendLine("        <th  align='left' style='width:5px;color:white;;padding-top: .5em; padding-bottom: .5em;'>" & "Description" & "</th>")
                sb.AppendLine("        <th  align='right' style='width:3px;color:white;;padding-top: .5em; padding-bottom: .5em;'>" & " Amount" & "</th>")
                sb.AppendLine("      </tr>")
                sb.AppendLine("     </thead>")
                sb.AppendLine("     <tbody >")
                ' Select with no filter returns every row in table order, and i numbers the rows
                ' from 1.
                For Each dr As DataRow In dtinfo.Select()
                    i = i + 1
                    sb.AppendLine("<tr>")
                    sb.AppendLine("<td style='width:2px;text-align:left;padding-top: .5em; padding-bottom: .5em;'>" & i & "</td>")
                    sb.AppendLine("<td style='width:5px;text-align:left;padding-top: .5em; padding-bottom: .5em;'>" & Server.HtmlEncode(dr("pcc_desc").ToString()) & "</td>")
                    sb.AppendLine("<td style='width:3px;text-align:right;padding-top: .5em; padding-bottom: .5em;'>" & FormatNumber(IIf(Convert.ToDouble(dr("totamt")) <> 0, Convert.ToDouble(dr("totamt").ToString), 0), Convert.ToInt32(decimalCount)) & "</td>")
                    sb.AppendLine("</tr>")
                Next
                sb.AppendLine("        </tbody></table>")
                ' Descriptions were HTML-encoded as each row was appended, but the table markup
                ' itself is inserted as is.
                strHTML = strHTML.Replace("[item List]", sb.ToString())
                ' The total is the sum of the item lines' totamt.
                strHTML = strHTML.Replace("[Total]", FormatNumber(IIf(Convert.ToDouble(dtinfo.Compute("SUM(totamt)", "").ToString()) <> 0, dtinfo.Compute("SUM(totamt)", "").ToString(), 0), Convert.ToInt32(decimalCount)))
                ' Today's date is converted to text implicitly, so its format follows the current
                ' culture rather than the fixed form used for [date].
                strHTML = strHTML.Replace("[PrintDate]", System.DateTime.Today)
                ' A missing UserName session entry makes ToString throw. The catch below logs it,
                ' and the voucher is not shown.
                strHTML = strHTML.Replace("[user]", Server.HtmlEncode(Session.Item("UserName").ToString()))
                strHTML = strHTML.Replace("[counter]", Server.HtmlEncode(dtinfo.Rows(0).Item("Bcc_desc").ToString()))
                ' Amount in words is built from the same total as [Total]. The result
                ' is inserted without HTML encoding.
                Dim strRupee As String = NumberToWords(IIf(Convert.ToDecimal(dtinfo.Compute("SUM(totamt)", "").ToString()) <> 0, Convert.ToDecimal(dtinfo.Compute("SUM(totamt)", "").ToString()), 0))
                ' The words in [rupees] come from NumberToWords, not from GetSubInWords in this
                ' class.
                strHTML = strHTML.Replace("[rupees]", strRupee)
                strHTML = strHTML.Replace("[Type]", Server.HtmlEncode(strPaymentType))
                ' The filled template becomes the print area's markup only after every replacement
                ' above has succeeded.
                PrintAreaDiv.InnerHtml = strHTML

            End If
        Catch ex As Exception
            ' Logs with the same details as the print handler and swallows the exception. A failed
            ' voucher therefore leaves the page as it was rather than raising an error.
            _genFun.AddToLogFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")

        End Try
    End Sub

End Class
