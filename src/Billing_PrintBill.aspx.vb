Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.HttpContext
Imports Cylaza.Mediware.CAS.Core
Imports Cylaza.Mediware.CAS.Domain

Partial Public Class Billing_PrintBill
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState

    ''' <summary>
    ''' Hidden field holding the outlet code for the client. It is set from the session on every
    ''' load, and only the M_CA_PrintBill branch overwrites it with the oucode query value.
    ''' </summary>
    Protected WithEvents hdoucode As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents btPrint As Global.System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    ''' <summary>
    ''' Shared helper used below for date parsing, hash comparison and writing log entries.
    ''' </summary>
    Private _genFun As New GenFunction

#Region "EVENTS"
    ''' <summary>
    ''' Hospital settings are read on every request, but the ReqType dispatch runs only on the first
    ''' load, so a postback prints nothing new. Any exception is logged and swallowed, and the page
    ''' renders with whatever was filled in before the failure.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim ht As New HospitalDto
        Dim htbll As New HospitalBLL
        Dim criteria As New Criteria
        Try
            ' Takes the first hospital record returned for an empty criteria. If nothing is
            ' returned, indexing throws, the Catch logs it, and no print branch runs.
            ht = htbll.Retrieve(criteria)(0)

            ' decimalCount is set before any print routine is called, so each routine sees the
            ' hospital's setting for this request.
            decimalCount = Convert.ToDecimal(ht.HospitalDecimal)
            ' This is assigned before the branches so that M_CA_PrintBill can replace it
            ' afterwards.
            hdoucode.Value = Session("OutletCode")
            If Not IsPostBack Then

                Dim Type As String = Request.Item("ReqType")
                If Type = "BL_PrintBill" Then
                    ' A missing ReprintNew and any value other than "Y" both print with the flag
                    ' False. Only exactly "Y" passes True.
                    If Not IsNothing(Request.Item("ReprintNew")) Then
                        If Request.Item("ReprintNew") = "Y" Then
                            PrintBill(Request.Item("Bill_SLNO"), True)  ' Print Bill Details
                        Else
                            PrintBill(Request.Item("Bill_SLNO"), False)  ' Print Bill Details
                        End If
                    Else
                        PrintBill(Request.Item("Bill_SLNO"), False)  ' Print Bill Details
                    End If
                    ' hfbmcslno keeps the bill serial on the rendered page, while the refund
                    ' branches clear it.
                    hfbmcslno.Value = Request.Item("Bill_SLNO")

                ElseIf Type = "OP_PrintRefundDetl" Then
                    PrintRefundBalnceItem(Request.Item("bmcslno"), Request.Item("rfcslno"))  ' Print Bill Details
                    hfbmcslno.Value = ""
                ElseIf Type = "BL_PrintBill" Then
                    PrintBill(Request.Item("Bill_SLNO"), False)  ' Print Bill Details
                    hfbmcslno.Value = Request.Item("Bill_SLNO")

                ElseIf Type = "C_NS_PrintBill" Then
                    PrintBill(Request.Item("Bill_SLNO"), False)  ' Print Bill Details
                    hfbmcslno.Value = Request.Item("Bill_SLNO")
                ElseIf Type = "M_LR_PrintBill" Then
                    PrintBill(Request.Item("Bill_SLNO"), False)  ' Print Bill Details
                    hfbmcslno.Value = Request.Item("Bill_SLNO")
                ElseIf Type = "M_NS_PrintBill" Then
                    PrintBill(Request.Item("Bill_SLNO"), False)  ' Print Bill Details
                    hfbmcslno.Value = Request.Item("Bill_SLNO")
                ElseIf Type = "M_CA_PrintBill" Then
                    hdoucode.Value = Request.Item("oucode")
                    PrintBill(Request.Item("Bill_SLNO"), False)  ' Print Bill Details
                    hfbmcslno.Value = Request.Item("Bill_SLNO")

                ElseIf Type = "BL_SettledPrintBill" Then
                    SettledPrintBill(Request.Item("Bill_SLNO"))
                ElseIf Type = "BL_PettyCash" Then
                    PrintPettyCash(Request.Item("pccSlno"))
                ElseIf Type = "INVESTIGATIONORDERS" Then
                    Dim orderDate As DateTime
                    ' OrderDate is parsed with the day first, then the month, then a four-digit
                    ' year.
                    _genFun.ConvertToDate(Request.Item("OrderDate"), orderDate, "dd/MM/yyyy")
                    LoadInvestigationDetails(Request.Item("PT_NO"), Request.Item("mhCode"), orderDate, Request.Item("type"), Request.Item("ConsltDr"))
                ElseIf Type = "BL_PrintBillAPI" Then
                    ' API callers have no login session, so the request is accepted only when two
                    ' checks pass. First, GetHMACSHA256, given the "ElAPISession" argument, must
                    ' turn Bill_SLNO followed directly by oucode into the Session query value.
                    ' Second, the bill's hospital must equal HoCode. AndAlso runs the database
                    ' lookup only after the hash matches. A missing Bill_SLNO, oucode or Session
                    ' value makes ToString throw, and the outer Catch logs it.
                    If _genFun.GetHMACSHA256(Request.Item("Bill_SLNO").ToString() + Request.Item("oucode").ToString(), "ElAPISession", True) = Request.Item("Session").ToString() AndAlso New BillingBLL().GetBillHospital(Request.Item("Bill_SLNO")) = Request.Item("HoCode") Then
                        Dim _portalBll As New PortalUserBLL
                        Dim _dt As DataTable
                        _dt = _portalBll.GetPortalSettings(Request.Item("HoCode"))
                        ' The first portal settings row supplies the identity for this request.
                        ' With no row, the request ends without printing and without writing any
                        ' response text, unlike the failed-check branch.
                        If Not IsNothing(_dt) AndAlso _dt.Rows.Count > 0 Then
                            ' These session values are written before PrintBill runs, so printing
                            ' happens under the configured portal user.
                            Session("HoCode") = Request.Item("HoCode")
                            Session("UserName") = _dt.Rows.Item(0)("USC_NAME") & ""
                            Session("UserCode") = _dt.Rows.Item(0)("PSC_DEFPORTALUSCODE") & ""
                        Else
                            _genFun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.Name & ", BL_PrintBillAPI: Portal User is not configured in portal settings", Nothing, "", "")
                            Return
                        End If
                    Else
                        Response.Write("Authentication failed")
                        _genFun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.Name & ", BL_PrintBillAPI: Authentication failed. Invalid Session ", Nothing, "", "")
                        Return
                    End If
                    ' Same ReprintNew rule as the plain BL_PrintBill branch.
                    If Not IsNothing(Request.Item("ReprintNew")) Then
                        If Request.Item("ReprintNew") = "Y" Then
                            PrintBill(Request.Item("Bill_SLNO"), True)  ' Print Bill Details
                        Else
                            PrintBill(Request.Item("Bill_SLNO"), False)  ' Print Bill Details
                        End If
                    Else
                        PrintBill(Request.Item("Bill_SLNO"), False)  ' Print Bill Details
                    End If
                    hfbmcslno.Value = Request.Item("Bill_SLNO")
                ElseIf Type = "OP_PrintRefundDetlAPI" Then
                    ' Same check as BL_PrintBillAPI, except the hash input is bmcslno followed by
                    ' rfcslno, and the hospital is looked up from bmcslno.
                    If _genFun.GetHMACSHA256(Request.Item("bmcslno").ToString() + Request.Item("rfcslno").ToString(), "ElAPISession", True) = Request.Item("Session").ToString() AndAlso New BillingBLL().GetBillHospital(Request.Item("bmcslno")) = Request.Item("HoCode") Then
                        Dim _portalBll As New PortalUserBLL
                        Dim _dt As DataTable
                        _dt = _portalBll.GetPortalSettings(Request.Item("HoCode"))
                        If Not IsNothing(_dt) AndAlso _dt.Rows.Count > 0 Then
                            Session("HoCode") = Request.Item("HoCode")
                            Session("UserName") = _dt.Rows.Item(0)("USC_NAME") & ""
                            Session("UserCode") = _dt.Rows.Item(0)("PSC_DEFPORTALUSCODE") & ""
                        Else
                            _genFun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.Name & ", OP_PrintRefundDetlAPI: Portal User is not configured in portal settings", Nothing, "", "")
                            Return
                        End If
                    Else
                        Response.Write("Authentication failed")
                        _genFun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.Name & ", OP_PrintRefundDetlAPI: Authentication failed. Invalid Session ", Nothing, "", "")
                        Return
                    End If
                    ' Reached only after both checks passed and the session identity was set.
                    PrintRefundBalnceItem(Request.Item("bmcslno"), Request.Item("rfcslno"))  ' Print Bill Details
                    hfbmcslno.Value = ""
                End If


            End If
        Catch ex As Exception
            ' The entry records the method name and the raw request URL, so a failed print can be
            ' traced back to its query string.
            _genFun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub
#End Region

#Region "Properties"

    ''' <summary>
    ''' Typed access to the request's profile. DirectCast throws if Context.Profile is not a
    ''' DefaultProfile.
    ''' </summary>
    Protected ReadOnly Property Profile() As System.Web.Profile.DefaultProfile
        Get
            Return DirectCast(Context.Profile, System.Web.Profile.DefaultProfile)
        End Get
    End Property

    ''' <summary>
    ''' Typed access to the running application object as the site's global application class. CType
    ''' throws if the instance is of another type.
    ''' </summary>
    Protected ReadOnly Property ApplicationInstance() As ASP.global_asax
        Get
            Return CType(Context.ApplicationInstance, ASP.global_asax)
        End Get
    End Property
#End Region
End Class
