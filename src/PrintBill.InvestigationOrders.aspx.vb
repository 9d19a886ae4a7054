' Builds a printable investigation-orders sheet for one patient, ordering date and doctor code. It
' reads an HTML template from the site's html folder and fills its bracketed placeholders with
' patient and doctor details taken from the first order row. It then builds a table of ordered
' items to replace [Details] and writes the finished markup into PrintAreaDiv. Any exception is
' logged and swallowed, so the page still renders without the print content.
Imports Cylaza.Mediware.CAS.Core
Imports Cylaza.Mediware.CAS.Domain
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data
Imports System.Data.SqlClient
Imports System.IO
Imports System.Text

Partial Public Class Billing_PrintBill

    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState

    Protected WithEvents spTitle As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    ''' <summary>
    ''' These hidden inputs carry the order date and patient number in the rendered page, and they
    ''' are set even when no order rows are found.
    ''' </summary>
    Protected WithEvents hdOrderDate As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdPntNo As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents PrintAreaDiv As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    ''' <summary>
    ''' The type value "All" lists every row; any other value lists only rows whose PRD_DATE is set
    ''' and differs from PRD_ORDERED_DATE. The counter i advances for every row, including skipped
    ''' ones, so a filtered list of three rows where only the first and third qualify prints serial
    ''' numbers 1 and 3.
    ''' </summary>
    Private Sub LoadInvestigationDetails(PntNo As String, mhcode As String, Ordereddate As Date, type As String, doCode As String)
        Dim objIn As New InvestigationBLL()
        Dim objBilling As New BillingBLL
        Dim dt As New DataTable
        Dim ConsultationOrdersHTML As String = ""

        Dim sr As StreamReader
        Dim line As String
        Dim ConsultationHTML As String = ""
        Dim InvestigationHtml As String = ""
        Dim ServiceHTML As String = ""
        Dim inv As String = ""


        Dim StrRow As System.Text.StringBuilder = New StringBuilder()

        Dim obj As Object
        StrRow.Append("")

        Dim i As Integer = 0

        Try
            spTitle.InnerText = "Investigation Orders"
            Dim dir1 As String = Server.MapPath("~") + "\html\"
            Dim ConsultationOrders As FileInfo = New FileInfo(dir1 + "InvestigationOrders.html")
            sr = ConsultationOrders.OpenText()
            ' The whole template is HTML-decoded before placeholders are replaced, while every
            ' inserted data value is HTML-encoded separately.
            ConsultationOrdersHTML = Server.HtmlDecode(sr.ReadToEnd())
            sr.Close()
            _genFun.HospitalInformation(ConsultationOrdersHTML, "")

            ' All header fields below come from row 0 only; the remaining rows feed just the item
            ' table.
            dt = objBilling.LoadInvestigationOrdersbyPntNoDate(PntNo, Ordereddate, doCode)
            hdOrderDate.Value = Ordereddate.ToString
            hdPntNo.Value = PntNo
            ' With no rows, PrintAreaDiv is never assigned, so the area keeps whatever markup the
            ' page already gives it.
            If dt.Rows.Count > 0 Then


                ' If the first row has an empty PT_NO, the header fill and the table are skipped,
                ' but [Details] is still replaced with an empty string and the other placeholders
                ' stay literal in the output.
                If Not dt.Rows(0)("PT_NO").ToString() = "" Then
                    ConsultationOrdersHTML = ConsultationOrdersHTML.Replace("[PatientID]", Server.HtmlEncode(dt.Rows(0)("PT_NO").ToString()))
                    ' The salutation loses its dots and is joined with ". " and the name, then
                    ' proper-cased, so "MR." and "JOHN SMITH" become "Mr. John Smith".
                    ConsultationOrdersHTML = ConsultationOrdersHTML.Replace("[PatientName]", Server.HtmlEncode(StrConv(dt.Rows(0)("SAC_ALIAS").ToString().Replace(".", "") & ". " & dt.Rows(0)("ptc_ptname"), VbStrConv.ProperCase, 0)))
                    ' Produces text such as "35 Y / M" from the age and gender columns.
                    ConsultationOrdersHTML = ConsultationOrdersHTML.Replace("[Age]", Server.HtmlEncode(dt.Rows(0)("PtAge").ToString() & " Y" & " / " & dt.Rows(0)("PtGender")))

                    ConsultationOrdersHTML = ConsultationOrdersHTML.Replace("[Date]", Server.HtmlEncode(CStr(dt.Rows(0)("PRD_ORDERED_DATE"))))

                    ' The rows may belong to several orders, so the highest OrderNo among them is
                    ' shown as the sheet's order number.
                    Dim mxOrderNo As String = dt.Compute("max(OrderNo)", "")
                    ConsultationOrdersHTML = ConsultationOrdersHTML.Replace("[OrderNo]", Server.HtmlEncode(mxOrderNo))

                    Dim objOpConsult As New OpConsultDto()
                    Dim objOpConsultBLL As New OpConsultBLL()
                    Dim objIPConsultBLL As New IPConsultBLL()

                    Dim objDocDto As New DoctorDto
                    Dim docBll As New DoctorBLL
                    Dim docCrt As New Criteria
                    docCrt.Add("DoCode", "=", dt.Rows(0)("DO_CODE").ToString, "")
                    ' ElementAtOrDefault(0) yields Nothing when no doctor matches, which selects
                    ' the fallback branch below.
                    objDocDto = docBll.Retrieve(docCrt).ElementAtOrDefault(0)
                    If Not IsNothing(objDocDto) Then
                        ConsultationOrdersHTML = ConsultationOrdersHTML.Replace("[DoctorName]", Server.HtmlEncode(objDocDto.DocName.ToString))
                        ConsultationOrdersHTML = ConsultationOrdersHTML.Replace("[DocQualification]", Server.HtmlEncode(objDocDto.DocQualification.ToString))
                        ConsultationOrdersHTML = ConsultationOrdersHTML.Replace("[Speciality]", Server.HtmlEncode(objDocDto.Speciality.ToString))
                        ConsultationOrdersHTML = ConsultationOrdersHTML.Replace("[DoCode]", Server.HtmlEncode(CStr(objDocDto.DoCode)))
                        ConsultationOrdersHTML = ConsultationOrdersHTML.Replace("[Department]", Server.HtmlEncode(objDocDto.DepartmentName.ToString))
                    Else
                        ' In the fallback the name and code come from the order row itself, and
                        ' the qualification, speciality and department placeholders are blanked.
                        ConsultationOrdersHTML = ConsultationOrdersHTML.Replace("[DoctorName]", Server.HtmlEncode(dt.Rows(0)("doc_name").ToString()))
                        ConsultationOrdersHTML = ConsultationOrdersHTML.Replace("[DoCode]", Server.HtmlEncode(CStr(dt.Rows(0)("DO_CODE"))))
                        ConsultationOrdersHTML = ConsultationOrdersHTML.Replace("[Department]", "")
                        ConsultationOrdersHTML = ConsultationOrdersHTML.Replace("[DocQualification]", "")
                        ConsultationOrdersHTML = ConsultationOrdersHTML.Replace("[Speciality]", "")
                    End If
                    Dim tw As IO.StringWriter = New IO.StringWriter()
                    Dim th As HtmlTextWriter = New HtmlTextWriter(tw)
                    ' Four columns are used: serial number, description, quantity and remarks.
                    StrRow.AppendLine("<table class='TableData' style='width:100%;'>")
                    StrRow.AppendLine("<tr    style=' height: 23px;'>")
                    StrRow.AppendLine("<th class='TableHead' align='left' style='width:7px;'>Sl#</th>")
                    StrRow.AppendLine("<th class='TableHead' align='left' >Description</th>")
                    StrRow.AppendLine("<th class='TableHead' align='center' >Quantity</th>")
                    StrRow.AppendLine("<th class='TableHead' align='left' >Remarks</th>")
                    StrRow.AppendLine("</tr>")

                    ' Select() with no filter returns every row of the table.
                    For Each r As DataRow In dt.Select()
                        i += 1
                        If type = "All" Then

                            StrRow.AppendLine("<tr>")
                            StrRow.AppendLine("<td class='TableData'>" & i & "</td>")
                            ' AndAlso stops the date comparison from running on a DBNull PRD_DATE,
                            ' and a differing date adds a red "Requested for" note.
                            If Not IsDBNull(r("PRD_DATE")) AndAlso r("PRD_DATE") <> r("PRD_ORDERED_DATE") Then
                                StrRow.AppendLine("<td class='TableData' style='white-space: pre-wrap;'>" & Server.HtmlEncode(StrConv(r("pdc_desc"), VbStrConv.ProperCase, 0)) & "<span style='color:red;'>(Requested for " & Server.HtmlEncode(CStr(r("PRD_DATE"))) & ")</span>" & " </td>")
                            Else
                                StrRow.AppendLine("<td class='TableData' style='white-space: pre-wrap;'>" & Server.HtmlEncode(StrConv(r("pdc_desc"), VbStrConv.ProperCase, 0)) & " </td>")
                            End If


                            ' A null quantity or remark renders as an empty cell instead of
                            ' failing the string conversion.
                            StrRow.AppendLine("<td class='TableData' style='text-align:center;' >" & Server.HtmlEncode(CStr(IIf(IsDBNull(r("PRN_QTY")), "", (r("PRN_QTY"))))) & "</td>")
                            StrRow.AppendLine("<td  class='TableData'><span Style='white-space: pre-wrap; word-break: break-word;' >" & Server.HtmlEncode(CStr(IIf(IsDBNull(r("REMARKS")), "", (r("REMARKS"))))) & "</span></td>")

                            StrRow.AppendLine("</tr>")
                        ElseIf Not IsDBNull(r("PRD_DATE")) Then

                            ' Only items requested for a date other than the ordering date appear
                            ' in the filtered listing.
                            If r("PRD_DATE") <> r("PRD_ORDERED_DATE") Then

                                StrRow.AppendLine("<tr>")
                                StrRow.AppendLine("<td class='TableData'>" & i & "</td>")

                                StrRow.AppendLine("<td class='TableData' style='white-space: pre-wrap;'>" & Server.HtmlEncode(StrConv(r("pdc_desc"), VbStrConv.ProperCase, 0)) & "<span style='color:red;'>(Requested for " & Server.HtmlEncode(CStr(r("PRD_DATE"))) & ")</span>" & " </td>")
                                StrRow.AppendLine("<td class='TableData' style='text-align:center;' >" & Server.HtmlEncode(CStr(IIf(IsDBNull(r("PRN_QTY")), "", (r("PRN_QTY"))))) & "</td>")
                                StrRow.AppendLine("<td  class='TableData'><span Style='white-space: pre-wrap; word-break: break-word;' >" & Server.HtmlEncode(CStr(IIf(IsDBNull(r("REMARKS")), "", (r("REMARKS"))))) & "</span></td>")

                                StrRow.AppendLine("</tr>")
                            End If
                        End If

                    Next
                    StrRow.AppendLine("</table>")

                End If
                ' This replacement sits outside the PT_NO check, so [Details] is always removed
                ' when any rows exist.
                ConsultationOrdersHTML = ConsultationOrdersHTML.Replace("[Details]", StrRow.ToString())



                StrRow.Clear()
                PrintAreaDiv.InnerHtml = ConsultationOrdersHTML
            End If
        Catch ex As Exception
            ' The log entry records the method name, the exception message and the raw request
            ' URL. The error is not rethrown, so the caller sees no failure.
            Dim objGenFun As New GenFunction()
            objGenFun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & _
                                   "Exception: " & ex.Message & " Exception Path : " & _
                                  System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try

    End Sub
End Class
