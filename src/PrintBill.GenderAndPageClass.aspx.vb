' Builds a print-preview page whose script, driven by query-string values, shows or hides a close
' button and auto-clicks a hidden print button, and adds a small helper that maps one-letter
' gender codes to display words. Each request runs ProcessRequest, then FrameworkInitialize, which
' points the page at a shared string resource and then assembles the control tree: a head with
' stylesheet links and a title, and a form holding hidden fields, the hidden print button and an
' empty print area. The head is written by a custom render method that interleaves its child
' controls, slices of that shared resource and encoded request values into one inline script. The
' resource and the file-dependency list live in shared fields that the first constructed instance
' fills, and later instances reuse them.
Imports System.Web.HttpContext
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports DataTier
Imports System.Data.SqlClient
Imports System
Imports System.Text.RegularExpressions
Imports System.Drawing
Imports Cylaza.Mediware.PdfGenerator

Partial Class Billing_PrintBill
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Maps a stored gender code to its display word by exact match on the four known letters, e.g.
    ''' "T" gives "Transgender" and "F" gives "Female".
    ''' </summary>
    Private Function GetGender(ByVal GenderCode As String) As String
        Select Case GenderCode
            Case "M"
                Return "Male"
            Case "F"
                Return "Female"
            Case "T"
                Return "Transgender"
            Case "O"
                Return "Other"
            ' Any unlisted code, including an empty string or Nothing (which Select Case compares
            ' as an empty string), falls here, so "X" and "O" both yield "Other" and the function
            ' never returns an empty result.
            Case Else
                Return "Other"
        End Select
    End Function
End Class

Namespace ASP

    ''' <summary>
    ''' Concrete page type that extends Billing_PrintBill, builds its whole markup tree in code and
    ''' takes its long static markup from a shared string resource.
    ''' </summary>
    <System.Runtime.CompilerServices.CompilerGlobalScope()>
    Public Class billing_printbill_aspx
        Inherits Global.Billing_PrintBill

        ''' <summary>
        ''' Shared across all instances: the flag makes the constructor load the string resource and
        ''' the dependency list once, and every later request reuses both objects.
        ''' </summary>
        Private Shared __initialized As Boolean
        Private Shared __stringResource As Object
        Private Shared __fileDependencies As Object

        <System.Diagnostics.DebuggerNonUserCode()>
        Public Sub New()
            ' The virtual path is set before the one-time setup because that setup resolves this
            ' page's file dependencies and string resource.
            Me.AppRelativeVirtualPath = "~/Billing/PrintBill.aspx"
            If Not __initialized Then
                __stringResource = Me.ReadStringResource()
                ' The array is declared with upper bound 1, so it holds exactly two paths: the
                ' markup file and its code file.
                Dim dependencies(1) As String
                dependencies(0) = "~/Billing/PrintBill.aspx"
                dependencies(1) = "~/Billing/PrintBill.aspx.vb"
                __fileDependencies = Me.GetWrappedFileDependencies(dependencies)
                __initialized = True
            End If
            ' Set on every construction, outside the one-time block; 30,000,000 seconds is about
            ' 347 days (30,000,000 / 86,400 ≈ 347.2), so long print jobs are in effect never cut
            ' off by the script timeout.
            Me.Server.ScriptTimeout = 30000000
        End Sub

        ''' <summary>
        ''' Returning False stops ASP.NET from binding handlers by method name such as Page_Load, so
        ''' page events run only where they are wired explicitly.
        ''' </summary>
        Protected Overrides ReadOnly Property SupportAutoEvents As Boolean
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Each link builder in this group makes one head link with a fixed relative href, so the
        ''' pages it points to must sit one folder above this page's folder.
        ''' </summary>
        <System.Diagnostics.DebuggerNonUserCode()>
        Private Function __BuildControl__control3() As HtmlLink
            Dim link As New HtmlLink()
            link.Href = "../CSS/bluestyle.css"
            DirectCast(link, IAttributeAccessor).SetAttribute("rel", "stylesheet")
            DirectCast(link, IAttributeAccessor).SetAttribute("type", "text/css")
            Return link
        End Function

        <System.Diagnostics.DebuggerNonUserCode()>
        Private Function __BuildControl__control4() As HtmlLink
            Dim link As New HtmlLink()
            link.Href = "../CSS/StyleReport.css"
            DirectCast(link, IAttributeAccessor).SetAttribute("rel", "stylesheet")
            DirectCast(link, IAttributeAccessor).SetAttribute("type", "text/css")
            Return link
        End Function

        <System.Diagnostics.DebuggerNonUserCode()>
        Private Function __BuildControl__control5() As HtmlLink
            Dim link As New HtmlLink()
            link.Href = "../CSS/EMRPatientRecord.css"
            ' HTML matches rel values without regard to case, so "Stylesheet" loads the same as
            ' the lowercase form used by the other links.
            DirectCast(link, IAttributeAccessor).SetAttribute("rel", "Stylesheet")
            DirectCast(link, IAttributeAccessor).SetAttribute("type", "text/css")
            Return link
        End Function

        <System.Diagnostics.DebuggerNonUserCode()>
        Private Function __BuildControl__control6() As HtmlLink
            Dim link As New HtmlLink()
            link.Href = "../css/EMRStyle.css"
            DirectCast(link, IAttributeAccessor).SetAttribute("rel", "stylesheet")
            DirectCast(link, IAttributeAccessor).SetAttribute("type", "text/css")
            Return link
        End Function

        ''' <summary>
        ''' The icon link sets only rel and href, with no type attribute.
        ''' </summary>
        <System.Diagnostics.DebuggerNonUserCode()>
        Private Function __BuildControl__control7() As HtmlLink
            Dim link As New HtmlLink()
            DirectCast(link, IAttributeAccessor).SetAttribute("rel", "shortcut icon")
            link.Href = "../img/favicon.ico"
            Return link
        End Function

        <System.Diagnostics.DebuggerNonUserCode()>
        Private Function __BuildControl__control8() As HtmlLink
            Dim link As New HtmlLink()
            link.Href = "../jqueryui/css/cupertino/jquery-ui-1.10.0.custom.css"
            DirectCast(link, IAttributeAccessor).SetAttribute("rel", "stylesheet")
            DirectCast(link, IAttributeAccessor).SetAttribute("type", "text/css")
            Return link
        End Function

        ''' <summary>
        ''' The title starts empty; setting Page.Title at run time fills this element because it is
        ''' a server-side title inside the head.
        ''' </summary>
        <System.Diagnostics.DebuggerNonUserCode()>
        Private Function __BuildControl__control9() As HtmlTitle
            Dim pageTitle As New HtmlTitle()
            Return pageTitle
        End Function

        ''' <summary>
        ''' The order in which children are added fixes their indices 0 to 6: five stylesheet links
        ''' at 0, 1, 2, 3 and 5, the icon link at 4 and the title at 6; __Render__control2 relies on
        ''' those indices, so adding or reordering a child here must be matched there.
        ''' </summary>
        <System.Diagnostics.DebuggerNonUserCode()>
        Private Function __BuildControl__control2() As HtmlHead
            Dim head As New HtmlHead("head")
            Dim link1 As HtmlLink = __BuildControl__control3()
            Dim link2, link3, link4, link5, link6 As HtmlLink
            Dim pageTitle As HtmlTitle
            Dim parser As IParserAccessor = head
            parser.AddParsedSubObject(link1)
            link2 = __BuildControl__control4()
            parser.AddParsedSubObject(link2)
            link3 = __BuildControl__control5()
            parser.AddParsedSubObject(link3)
            link4 = __BuildControl__control6()
            parser.AddParsedSubObject(link4)
            link5 = __BuildControl__control7()
            parser.AddParsedSubObject(link5)
            link6 = __BuildControl__control8()
            parser.AddParsedSubObject(link6)
            pageTitle = __BuildControl__control9()
            parser.AddParsedSubObject(pageTitle)
            ' With a render delegate set, the head no longer renders its children on its own;
            ' __Render__control2 decides what is written and in what order.
            head.SetRenderMethodDelegate(New RenderMethod(AddressOf __Render__control2))
            Return head
        End Function

        ''' <summary>
        ''' Writes the head by rendering each child by index, inserting resource slices of fixed
        ''' offset and length and building the inline ready-handler script from request and session
        ''' values.
        ''' </summary>
        Private Sub __Render__control2(ByVal __w As HtmlTextWriter, ByVal parameterContainer As Control)
            parameterContainer.Controls(0).RenderControl(__w)
            parameterContainer.Controls(1).RenderControl(__w)
            parameterContainer.Controls(2).RenderControl(__w)
            ' The first resource slice covers offsets 0 to 348 and is written between the third
            ' and fourth links.
            Me.WriteUTF8ResourceString(__w, 0, 349, True)
            parameterContainer.Controls(3).RenderControl(__w)
            parameterContainer.Controls(4).RenderControl(__w)
            parameterContainer.Controls(5).RenderControl(__w)
            parameterContainer.Controls(6).RenderControl(__w)
            __w.Write(vbCrLf & "    <script type=""text/javascript"">" & vbCrLf & "        $(document).ready(function () {" & vbCrLf & vbCrLf & "            if (('")
            ' Each request value is passed through JavaScriptStringEncode before being placed
            ' inside a single-quoted script string, so quotes and line breaks in it are escaped; a
            ' missing value writes as an empty string.
            __w.Write(HttpUtility.JavaScriptStringEncode(Request("ReqType")))
            __w.Write("' == ""OP_PrintRefundDetl"") || (('")
            __w.Write(HttpUtility.JavaScriptStringEncode(Request("ReqType")))
            __w.Write("' == ""BL_PrintBill"") && ('")
            __w.Write(HttpUtility.JavaScriptStringEncode(Request("ReprintNew")))
            ' The close button is shown when ReqType is OP_PrintRefundDetl, or when ReqType is
            ' BL_PrintBill and ReprintNew is "Y".
            __w.Write("' == ""Y""))) {" & vbCrLf & "                $('#DivRightCloseButton').show();" & vbCrLf & "            }" & vbCrLf & vbCrLf & "            if ('")
            __w.Write(HttpUtility.JavaScriptStringEncode(Request("Popup")))
            ' The Popup tests run after the ReqType test and so override it: with
            ' ReqType=OP_PrintRefundDetl and Popup=N the button is first shown, then hidden.
            __w.Write("' == ""N"") {" & vbCrLf & "                $('#DivRightCloseButton').hide();" & vbCrLf & "            }" & vbCrLf & vbCrLf & "            if ('")
            __w.Write(HttpUtility.JavaScriptStringEncode(Request("Popup")))
            __w.Write("' == ""Y"") {" & vbCrLf & "                $('#DivRightCloseButton').show();" & vbCrLf & "            }" & vbCrLf & vbCrLf & "            var url1 = window.location.search;" & vbCrLf & "            $('#_btnPrint').focus();" & vbCrLf & "            if ('")
            __w.Write(HttpUtility.JavaScriptStringEncode(Request("ReqType")))
            ' The resource slices are contiguous: 0+349=349, 349+265=614, 614+262=876 and so on,
            ' each starting where the previous one ended, so changing one length shifts every
            ' later offset.
            Me.WriteUTF8ResourceString(__w, 349, 265, True)
            __w.Write(HttpUtility.JavaScriptStringEncode(Request("Page")))
            __w.Write("' == ""PendingAppr"") {" & vbCrLf & "                    window.parent.$('#MedApprovalDiv').slideUp();" & vbCrLf & "                }" & vbCrLf & "                else if ('")
            __w.Write(HttpUtility.JavaScriptStringEncode(Request("ReqType")))
            __w.Write("' == ""BL_PrintBill"" && '")
            __w.Write(HttpUtility.JavaScriptStringEncode(Request("ReprintNew")))
            Me.WriteUTF8ResourceString(__w, 614, 262, True)
            __w.Write(HttpUtility.JavaScriptStringEncode(Request("ReqType")))
            __w.Write("' == ""BL_PrintBill"" || '")
            __w.Write(HttpUtility.JavaScriptStringEncode(Request("ReqType")))
            Me.WriteUTF8ResourceString(__w, 876, 423, True)
            __w.Write(HttpUtility.JavaScriptStringEncode(Request("ReqType")))
            Me.WriteUTF8ResourceString(__w, 1299, 509, True)
            __w.Write(HttpUtility.JavaScriptStringEncode(Request("ReqType")))
            Me.WriteUTF8ResourceString(__w, 1808, 445, True)
            __w.Write(HttpUtility.JavaScriptStringEncode(Request("ReqType")))
            Me.WriteUTF8ResourceString(__w, 2253, 322, True)
            __w.Write(HttpUtility.JavaScriptStringEncode(Request("ReqType")))
            Me.WriteUTF8ResourceString(__w, 2575, 422, True)
            __w.Write(HttpUtility.JavaScriptStringEncode(Request("ReqType")))
            Me.WriteUTF8ResourceString(__w, 2997, 445, True)
            __w.Write(HttpUtility.JavaScriptStringEncode(Request("ReqType")))
            Me.WriteUTF8ResourceString(__w, 3442, 445, True)
            __w.Write(HttpUtility.JavaScriptStringEncode(Request("ReqType")))
            ' For INVESTIGATIONORDERS the beforeunload handler is removed, and the DirectPrint
            ' path runs only when the literal text "DirectPrint" appears in the query string.
            __w.Write("' == ""INVESTIGATIONORDERS"") {" & vbCrLf & vbCrLf & "                    $(window).off('beforeunload');" & vbCrLf & "                    if (url1.match(""DirectPrint"") != null) {" & vbCrLf & "                        if (url1.match(""DirectPrint"").length > 0) {" & vbCrLf & "                            if ('")
            __w.Write(HttpUtility.JavaScriptStringEncode(Request("DirectPrint")))
            Me.WriteUTF8ResourceString(__w, 3887, 297, True)
            ' Each of these repeated groups appends FDATE, EDATE, DO_CODE and the patient number
            ' to a script-side query string, and the four groups differ only in the resource slice
            ' around them.
            __w.Write(HttpUtility.JavaScriptStringEncode(Request("FDATE")))
            __w.Write("' + '&EDATE=' + '")
            __w.Write(HttpUtility.JavaScriptStringEncode(Request("EDATE")))
            __w.Write("' + '&DO_CODE=' + '")
            __w.Write(HttpUtility.JavaScriptStringEncode(Request("DO_CODE")))
            __w.Write("' + '&PT_NO=' + '")
            ' The script parameter named PT_NO is filled from the request key PTNO, so callers
            ' must pass PTNO.
            __w.Write(HttpUtility.JavaScriptStringEncode(Request("PTNO")))
            Me.WriteUTF8ResourceString(__w, 4184, 376, True)
            __w.Write(HttpUtility.JavaScriptStringEncode(Request("FDATE")))
            __w.Write("' + '&EDATE=' + '")
            __w.Write(HttpUtility.JavaScriptStringEncode(Request("EDATE")))
            __w.Write("' + '&DO_CODE=' + '")
            __w.Write(HttpUtility.JavaScriptStringEncode(Request("DO_CODE")))
            __w.Write("' + '&PT_NO=' + '")
            __w.Write(HttpUtility.JavaScriptStringEncode(Request("PTNO")))
            Me.WriteUTF8ResourceString(__w, 4560, 410, True)
            __w.Write(HttpUtility.JavaScriptStringEncode(Request("FDATE")))
            __w.Write("' + '&EDATE=' + '")
            __w.Write(HttpUtility.JavaScriptStringEncode(Request("EDATE")))
            __w.Write("' + '&DO_CODE=' + '")
            __w.Write(HttpUtility.JavaScriptStringEncode(Request("DO_CODE")))
            __w.Write("' + '&PT_NO=' + '")
            __w.Write(HttpUtility.JavaScriptStringEncode(Request("PTNO")))
            Me.WriteUTF8ResourceString(__w, 4970, 391, True)
            __w.Write(HttpUtility.JavaScriptStringEncode(Request("FDATE")))
            __w.Write("' + '&EDATE=' + '")
            __w.Write(HttpUtility.JavaScriptStringEncode(Request("EDATE")))
            __w.Write("' + '&DO_CODE=' + '")
            __w.Write(HttpUtility.JavaScriptStringEncode(Request("DO_CODE")))
            __w.Write("' + '&PT_NO=' + '")
            __w.Write(HttpUtility.JavaScriptStringEncode(Request("PTNO")))
            Me.WriteUTF8ResourceString(__w, 5361, 1448, True)
            ' The session value is written directly and then followed by ".toString()'" in the
            ' script; a missing session entry writes nothing.
            __w.Write(Session("HoCode"))
            __w.Write(".toString()'.length > 0) {" & vbCrLf & "                        var HCode = '")
            ' Appending "" turns a missing (Nothing) session entry into an empty string before it
            ' is written.
            __w.Write(Session("HoCode") & "")
            Me.WriteUTF8ResourceString(__w, 6809, 3121, True)
            __w.Write(HttpUtility.JavaScriptStringEncode(Request("DirectPrint")))
            __w.Write("' == ""Y"" && '")
            __w.Write(HttpUtility.JavaScriptStringEncode(Request("ReqType")))
            ' A direct-print request for investigation orders clicks #imgbtnclose; every other
            ' case reaching this point triggers the hidden print button.
            __w.Write("' == ""INVESTIGATIONORDERS"") {" & vbCrLf & "                        $(""#imgbtnclose"").click();" & vbCrLf & "                    }" & vbCrLf & "                    else {" & vbCrLf & "                        $('#")
            ' The button's ClientID is written rather than a fixed id, so the script keeps
            ' matching the id the button actually renders with.
            __w.Write(btPrint.ClientID)
            __w.Write("').trigger(""click"");" & vbCrLf & "                    }" & vbCrLf & "                }" & vbCrLf & "                else {" & vbCrLf & "                    $('#")
            __w.Write(btPrint.ClientID)
            __w.Write("').trigger(""click"");" & vbCrLf & "                }" & vbCrLf & "            }" & vbCrLf & "            else {" & vbCrLf & "                $('#")
            __w.Write(btPrint.ClientID)
            ' The last head slice ends at 9930+627=10557, which is exactly where the form's
            ' resource-based literal begins.
            Me.WriteUTF8ResourceString(__w, 9930, 627, True)
        End Sub

        ''' <summary>
        ''' The span is also stored in the page's spTitle field, so server code can change its
        ''' "Print Preview" text before rendering.
        ''' </summary>
        <System.Diagnostics.DebuggerNonUserCode()>
        Private Function __BuildControlspTitle() As HtmlGenericControl
            Dim span As New HtmlGenericControl("span")
            spTitle = span
            span.ID = "spTitle"
            Dim parser As IParserAccessor = span
            parser.AddParsedSubObject(New LiteralControl("Print Preview"))
            Return span
        End Function

        ''' <summary>
        ''' Each hidden-field builder stores its control in the matching page field and gives it a
        ''' fixed ID, so server code can set values that the browser script can read.
        ''' </summary>
        <System.Diagnostics.DebuggerNonUserCode()>
        Private Function __BuildControlhdoucode() As HtmlInputHidden
            Dim hidden As New HtmlInputHidden()
            hdoucode = hidden
            DirectCast(hidden, IAttributeAccessor).SetAttribute("type", "hidden")
            hidden.ID = "hdoucode"
            Return hidden
        End Function

        <System.Diagnostics.DebuggerNonUserCode()>
        Private Function __BuildControlhdOrderDate() As HtmlInputHidden
            Dim hidden As New HtmlInputHidden()
            hdOrderDate = hidden
            DirectCast(hidden, IAttributeAccessor).SetAttribute("type", "hidden")
            hidden.ID = "hdOrderDate"
            Return hidden
        End Function

        <System.Diagnostics.DebuggerNonUserCode()>
        Private Function __BuildControlhdPntNo() As HtmlInputHidden
            Dim hidden As New HtmlInputHidden()
            hdPntNo = hidden
            DirectCast(hidden, IAttributeAccessor).SetAttribute("type", "hidden")
            hidden.ID = "hdPntNo"
            Return hidden
        End Function

        <System.Diagnostics.DebuggerNonUserCode()>
        Private Function __BuildControlhfbmcslno() As HtmlInputHidden
            Dim hidden As New HtmlInputHidden()
            hfbmcslno = hidden
            DirectCast(hidden, IAttributeAccessor).SetAttribute("type", "hidden")
            hidden.ID = "hfbmcslno"
            Return hidden
        End Function

        ''' <summary>
        ''' The button is hidden with display: none and has no visible role; it is reached only by
        ''' the script triggering a click on it.
        ''' </summary>
        <System.Diagnostics.DebuggerNonUserCode()>
        Private Function __BuildControlbtPrint() As HtmlInputButton
            Dim button As New HtmlInputButton()
            btPrint = button
            button.ID = "btPrint"
            DirectCast(button, IAttributeAccessor).SetAttribute("type", "button")
            button.Value = "button"
            DirectCast(button, IAttributeAccessor).SetAttribute("style", "display: none;")
            Return button
        End Function

        ''' <summary>
        ''' The print area starts with only whitespace, and output placed into this div is what the
        ''' page shows as the preview.
        ''' </summary>
        <System.Diagnostics.DebuggerNonUserCode()>
        Private Function __BuildControlPrintAreaDiv() As HtmlGenericControl
            Dim div As New HtmlGenericControl("div")
            PrintAreaDiv = div
            div.ID = "PrintAreaDiv"
            DirectCast(div, IAttributeAccessor).SetAttribute("style", "display: block")
            Dim parser As IParserAccessor = div
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "            "))
            Return div
        End Function

        ''' <summary>
        ''' The form renders its children in the order they are added, so the title span, the
        ''' resource markup, the hidden fields, the button and the print area appear in that order
        ''' in the output.
        ''' </summary>
        <System.Diagnostics.DebuggerNonUserCode()>
        Private Function __BuildControlform1() As HtmlForm
            Dim form As New HtmlForm()
            form1 = form
            form.ID = "form1"
            Dim titleSpan As HtmlGenericControl
            Dim hiddenOuCode, hiddenOrderDate, hiddenPntNo, hiddenBmcSlNo As HtmlInputHidden
            Dim printButton As HtmlInputButton
            Dim printArea As HtmlGenericControl
            Dim parser As IParserAccessor = form
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "        <div class=""TitleDisplay"">" & vbCrLf & "            "))
            titleSpan = __BuildControlspTitle()
            parser.AddParsedSubObject(titleSpan)
            ' Draws the 1,528-character slice that starts at 10557 in the shared resource,
            ' continuing the sequence the head's render method used.
            parser.AddParsedSubObject(Me.CreateResourceBasedLiteralControl(10557, 1528, True))
            hiddenOuCode = __BuildControlhdoucode()
            parser.AddParsedSubObject(hiddenOuCode)
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "                "))
            hiddenOrderDate = __BuildControlhdOrderDate()
            parser.AddParsedSubObject(hiddenOrderDate)
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "                "))
            hiddenPntNo = __BuildControlhdPntNo()
            parser.AddParsedSubObject(hiddenPntNo)
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "                "))
            hiddenBmcSlNo = __BuildControlhfbmcslno()
            parser.AddParsedSubObject(hiddenBmcSlNo)
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "                "))
            printButton = __BuildControlbtPrint()
            parser.AddParsedSubObject(printButton)
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "            </div>" & vbCrLf & "            "))
            printArea = __BuildControlPrintAreaDiv()
            parser.AddParsedSubObject(printArea)
            ' The confirmation div starts hidden, and its id is fixed in literal markup, so any
            ' script that shows it must look it up by that id.
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "            <div id=""divconfirmation"" title=""Confirmation"" style=""width: 20%; text-align: center; padding-top: 3%; padding-bottom: 2%; font-size: 12px; font-weight: bold; display: none;"">" & vbCrLf & "            </div>" & vbCrLf & "        </div>" & vbCrLf & "    "))
            Return form
        End Function

        ''' <summary>
        ''' Builds the full document in order: doctype and html opening, head, body opening, form,
        ''' then the closing tags.
        ''' </summary>
        <System.Diagnostics.DebuggerNonUserCode()>
        Private Sub __BuildControlTree(ByVal __ctrl As billing_printbill_aspx)
            ' Culture is set before any control is created, so controls built afterwards see the
            ' request's culture.
            InitializeCulture()
            Dim head As HtmlHead
            Dim form As HtmlForm
            Dim parser As IParserAccessor = __ctrl
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & vbCrLf & "<!DOCTYPE html PUBLIC ""-//W3C//DTD XHTML 1.0 Transitional//EN"" ""http://www.w3.org/TR/xhtml1/DTD/xhtml1-transitional.dtd"">" & vbCrLf & "<html xmlns=""http://www.w3.org/1999/xhtml"">" & vbCrLf))
            head = __BuildControl__control2()
            parser.AddParsedSubObject(head)
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "<body>" & vbCrLf & "    "))
            form = __BuildControlform1()
            parser.AddParsedSubObject(form)
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "</body>" & vbCrLf & "</html>" & vbCrLf))
        End Sub

        ''' <summary>
        ''' The resource pointer must be set before the tree is built, because the resource-based
        ''' literal and the head's render method read slices from it.
        ''' </summary>
        <System.Diagnostics.DebuggerNonUserCode()>
        Protected Overrides Sub FrameworkInitialize()
            MyBase.FrameworkInitialize()
            Me.SetStringResourcePointer(__stringResource, 0)
            __BuildControlTree(Me)
            Me.AddWrappedFileDependencies(__fileDependencies)
            ' Turns on request validation for the form, query-string and cookie collections, so
            ' values read later such as Request("ReqType") are checked when first accessed.
            Me.Request.ValidateInput()
        End Sub

        ''' <summary>
        ''' Returns a fixed number that ASP.NET uses to identify this page type, for example when
        ''' checking posted view state against the page.
        ''' </summary>
        <System.Diagnostics.DebuggerNonUserCode()>
        Public Overrides Function GetTypeHashCode() As Integer
            Return -432286494
        End Function

        ''' <summary>
        ''' Delegates straight to the base Page pipeline, which calls FrameworkInitialize and then
        ''' runs the page lifecycle.
        ''' </summary>
        <System.Diagnostics.DebuggerNonUserCode()>
        Public Overrides Sub ProcessRequest(ByVal context As System.Web.HttpContext)
            MyBase.ProcessRequest(context)
        End Sub
    End Class

End Namespace
