Namespace Cylaza.Mediware.CAS.Domain

    ''' <summary>
    ''' Bills, refunds, payments and investigation orders as the print page reads them. Column
    ''' names are the page's (aliases in each SELECT); bill-level fields repeat on every line.
    ''' </summary>
    Public Class BillingBLL

        ' The bill's header fields, shared by the bill and the refund queries.
        Private Const BillHeader As String =
            "m.BMD_DATE, m.PT_NO, COALESCE(sa.SAC_ALIAS, '') AS SAC_ALIAS, COALESCE(p.PTC_NAME, m.BMC_PTNAME, '') AS PTC_NAME, " &
            "COALESCE(p.PTC_SEX, m.BMC_SEX, 'O') AS PTC_SEX, COALESCE(p.PTN_YEARAGE, m.BMN_AGE, 0) AS PTN_YEARAGE, " &
            "COALESCE(p.PTN_MONTHAGE, 0) AS PTN_MONTHAGE, COALESCE(p.PTN_DAYAGE, 0) AS PTN_DAYAGE, pt.PTC_DESC, m.BMC_CACR, " &
            "m.BMC_IPOP, m.BMC_LOADD1, m.BMC_LOADD2, m.BMC_MOBILENO, dr.DOC_NAME, dr.DOC_QUAL, dp.DPC_DESC, cu.CUC_NAME, cu.CUC_GSTIN, " &
            "pk.PKC_DESC, ou.OUC_DESC, cn.CNC_DESC, inc.INC_DESC, m.BMC_POLICYNO AS INS_POLICYNO, po.POC_NAME, " &
            "COALESCE(rp.RPN_PTPAYABLE, 0) AS RPN_PTPAYABLE "

        ''' <summary>
        ''' BillHeader's aliases (p, sa, pt, dr, dp, cu, pk, ou, cn, inc, po, rp) come from these
        ''' joins, so the two constants go together. Every join is LEFT, so a bill whose patient,
        ''' doctor or other code has no row still gives a row, with nulls there. The salutation
        ''' falls back to the bill's own SA_CODE when there is no patient row.
        ''' </summary>
        Private Const BillJoins As String =
            "FROM BILLMASTER m LEFT JOIN PATIENT p ON p.PT_NO = m.PT_NO LEFT JOIN SALUTATION sa ON sa.SA_CODE = COALESCE(p.SA_CODE, m.SA_CODE) " &
            "LEFT JOIN PATIENTTYPE pt ON pt.PTY_CODE = m.PTY_CODE LEFT JOIN DOCTOR dr ON dr.DO_CODE = m.DO_CODE " &
            "LEFT JOIN DEPARTMENT dp ON dp.DP_CODE = dr.DP_CODE LEFT JOIN CUSTOMER cu ON cu.CU_CODE = m.CU_CODE " &
            "LEFT JOIN PACKAGE pk ON pk.PK_CODE = m.PK_CODE LEFT JOIN OUTLET ou ON ou.OU_CODE = m.OU_CODE " &
            "LEFT JOIN COUNTER cn ON cn.CN_CODE = m.CN_CODE LEFT JOIN INSURANCE inc ON inc.IN_CODE = m.IN_CODE " &
            "LEFT JOIN POLICY po ON po.PO_CODE = m.PO_CODE LEFT JOIN RECEIPTPAYABLE rp ON rp.BM_SLNO = m.BM_SLNO "

        ''' <summary>One row per bill line, package lines first. pk_code is the bill's package,
        ''' packagecode/PKCODE the line's; detlNetamt and detltotDisAmt total the package's lines.</summary>
        Public Function BL_BilledDetails(ByVal slno As String, ByVal reserved As String) As DataTable
            ' BILLDETAIL and PROCEDURES are joined inner, so a bill with no lines returns no rows,
            ' and a line whose procedure is missing is dropped. In SQLite "d.PK_CODE IS NULL" is 0
            ' or 1, so package lines (0) sort before the rest (1), each group by BDN_CNT. The two
            ' subqueries match lines on the bill's own PK_CODE: with that package's lines at net
            ' 100 and 50, every row has detlNetamt 150. With no bill package the equality never
            ' holds and both read 0.
            Return DataAccess.Query("SELECT " & BillHeader & ", strftime('%d/%m/%Y %H:%M', m.BMD_DATE) AS Bmd_Datei, m.BM_NO, m.BMC_CANCEL, " &
                "COALESCE(rp.RPN_TOTCOPAYMENT, 0) AS RPN_TOTCOPAYMENT, " &
                "m.BMC_REMARKS AS Bmc_Remarks, m.BMC_EMPCODE AS Bmc_Empcode, e.EMC_NAME AS EmpName, m.BMC_COPERBASEDON, " &
                "rd.DOC_NAME AS refDOC_NAME, rh.RHC_DESC, sc.SCC_DESC, m.PK_CODE AS pk_code, bed.BDC_NO, ns.NSC_DESC, us.USC_NAME AS Usc_Name, " &
                "m.BMN_GROAMT, m.BMN_DISAMT, m.BMN_NETAMT, m.BMN_TOTTAXCH, m.BMN_ADVAMOUNT, m.BMN_TOTDEDUCT, m.BMN_CASH AS Bmn_Cash, " &
                "m.BMN_CARD AS Bmn_Card, m.BMN_CHEQUE AS Bmn_Cheque, m.BMN_CREDIT, m.BMN_CRRECVD AS Crrecvd, m.BMN_ARNAMOUNT AS arnamount, " &
                "d.BDN_CNT AS Bmc_Cnt, d.PD_CODE AS ProcedureCode, pd.PDC_DESC AS ""Procedure"", pd.PDC_SHORTCODE AS SHORT_CODE, " &
                "d.SC_CODE AS Sc_Code, d.BDC_SCHEMEDESC AS SCHEME_DESC, d.BDC_SCHEMECPT AS SCHEME_CPTCODE, d.BDC_INSURED AS Insured, " &
                "d.BDN_QTY AS Units, d.BDN_RATE AS Rate, d.BDN_DISPER AS Disc, d.BDN_DEDPER AS Ded, d.BDN_COPER AS Co, " &
                "d.BDN_DISAMT AS DiscAmt, d.BDN_NETAMT AS NetAmt, d.BDC_TAXDESC AS tax, d.BDN_TAXAMT AS taxamt, " &
                "d.BDN_TAXSPLIT1 AS Bdn_Taxsplit1, d.BDN_TAXSPLIT2 AS Bdn_Taxsplit2, d.BDN_TAXSPLITPER AS Bdn_Taxsplitper, " &
                "d.BDN_TOTCESS AS Bdn_Totcess, COALESCE(d.PK_CODE, '') AS packagecode, d.PK_CODE AS PKCODE, " &
                "(SELECT COALESCE(SUM(x.BDN_NETAMT), 0) FROM BILLDETAIL x WHERE x.BM_SLNO = m.BM_SLNO AND x.PK_CODE = m.PK_CODE) AS detlNetamt, " &
                "(SELECT COALESCE(SUM(x.BDN_DISAMT), 0) FROM BILLDETAIL x WHERE x.BM_SLNO = m.BM_SLNO AND x.PK_CODE = m.PK_CODE) AS detltotDisAmt " &
                BillJoins & "JOIN BILLDETAIL d ON d.BM_SLNO = m.BM_SLNO JOIN PROCEDURES pd ON pd.PD_CODE = d.PD_CODE " &
                "LEFT JOIN EMPLOYEE e ON e.EM_CODE = m.BMC_EMPCODE LEFT JOIN DOCTOR rd ON rd.DO_CODE = m.REFDO_CODE " &
                "LEFT JOIN REFHOSPITAL rh ON rh.RH_CODE = m.RH_CODE LEFT JOIN SCHEME sc ON sc.SC_CODE = m.SC_CODE " &
                "LEFT JOIN BED bed ON bed.BED_CODE = m.BED_CODE LEFT JOIN NURSINGSTATION ns ON ns.NS_CODE = m.NS_CODE " &
                "LEFT JOIN USERS us ON us.US_CODE = m.US_CODE WHERE m.BM_SLNO = @p0 ORDER BY d.PK_CODE IS NULL, d.BDN_CNT", slno)
        End Function

        Public Function BL_Patientinfo(ByVal ptNo As String, Optional ByVal reserved As String = "", Optional ByVal flag As Boolean = False, Optional ByVal reserved2 As String = "") As DataTable
            ' One row per matching patient; an empty table when the number is unknown.
            Return DataAccess.Query("SELECT PT_NO, PTC_NAME FROM PATIENT WHERE PT_NO = @p0", ptNo)
        End Function

        ''' <summary>How often the bill has been printed; 0 for an unknown bill.</summary>
        Public Function GetPrintCount(ByVal slno As String) As Integer
            Dim dt As DataTable = DataAccess.Query("SELECT BMN_PRINTCOUNT FROM BILLMASTER WHERE BM_SLNO = @p0", slno)
            Return If(dt.Rows.Count > 0, CInt(dt.Rows(0)(0)), 0)
        End Function

        ''' <summary>The hospital a bill belongs to; "" for an unknown bill.</summary>
        Public Function GetBillHospital(ByVal slno As String) As String
            Dim dt As DataTable = DataAccess.Query("SELECT MH_CODE FROM BILLMASTER WHERE BM_SLNO = @p0", slno)
            Return If(dt.Rows.Count > 0, dt.Rows(0)(0).ToString(), "")
        End Function

        Public Sub UpdateBillForPrint(ByVal slno As String, ByVal count As Integer)
            ' Arguments bind by position, so slno is @p0 and count is @p1, whatever their order in
            ' the text. The column is set, not incremented: to record one more print the caller
            ' passes GetPrintCount(slno) + 1, e.g. 3 after two prints. An unknown slno updates
            ' nothing.
            DataAccess.Execute("UPDATE BILLMASTER SET BMN_PRINTCOUNT = @p1 WHERE BM_SLNO = @p0", slno, count)
        End Sub

        ' Refunds of one bill that are not cancelled, with the bill's line.
        Private Const LiveRefunds As String =
            "FROM REFUND r JOIN BILLMASTER m ON m.BM_SLNO = r.BM_SLNO JOIN BILLDETAIL d ON d.BM_SLNO = r.BM_SLNO AND d.BDN_CNT = r.BDN_CNT " &
            "WHERE r.BM_SLNO = @p0 AND m.MH_CODE = @p1 AND COALESCE(r.RFC_CANCEL, '') <> 'C'"

        ''' <summary>The refunds of one bill line, summed; the columns are null when it has none.</summary>
        Public Function GetRefundedQuantityRequested(ByVal slno As String, ByVal procedureCode As String, ByVal bmcCnt As String, ByVal hoCode As String) As DataTable
            ' LiveRefunds uses @p0 for the bill and @p1 for the hospital, so those two come first;
            ' @p2 and @p3 narrow the result to one line. A refund whose RFC_CANCEL is null counts
            ' as live through COALESCE. An aggregate without GROUP BY always returns exactly one
            ' row, which is where the nulls come from. A bill of another hospital reads like one
            ' without refunds.
            Return DataAccess.Query("SELECT SUM(r.RFN_AMT) AS BDN_REFUNDAMT, SUM(r.RFN_TAXAMT) AS REFUNDTAXAMT, SUM(r.RFN_DISAMT) AS REFUNDDISCOUNTAMT, " &
                "SUM(r.RFN_SPLIT1) AS REFUNDSPLIT1, SUM(r.RFN_SPLIT2) AS REFUNDSPLIT2, SUM(r.RFN_CESSAMT) AS REFUNDCESSAMT " &
                LiveRefunds & " AND d.PD_CODE = @p2 AND r.BDN_CNT = @p3", slno, hoCode, procedureCode, bmcCnt)
        End Function

        ''' <summary>A bill's refunds summed by who gets them back.</summary>
        Public Function GetRefundDetailsofBill(ByVal slno As String, ByVal hoCode As String) As DataTable
            ' COALESCE turns empty sums into 0, so unlike the per-line query this single row never
            ' holds nulls.
            Return DataAccess.Query("SELECT COALESCE(SUM(r.RFN_PTREFUND), 0) AS PATIENTREFUNDABLEAMT, COALESCE(SUM(r.RFN_CREDITREFUND), 0) AS CREDITREFUNDABLEAMT, " &
                "COALESCE(SUM(r.RFN_COPAYREFUND), 0) AS COPAYREFUNDABLEAMT, COALESCE(SUM(r.RFN_DEDUCTREFUND), 0) AS DEDUCTREFUNDABLEAMT " & LiveRefunds, slno, hoCode)
        End Function

        ''' <summary>
        ''' The outlet's description, or "" when no OUTLET row has the code.
        ''' </summary>
        Public Function GetOutlet(ByVal ouCode As String) As String
            Dim dt As DataTable = DataAccess.Query("SELECT OUC_DESC FROM OUTLET WHERE OU_CODE = @p0", ouCode)
            Return If(dt.Rows.Count > 0, dt.Rows(0)(0).ToString(), "")
        End Function

        Public Function GetOutlets(ByVal hoCode As String) As DataTable
            ' Only the given hospital's outlets, as description then code, in no set order.
            Return DataAccess.Query("SELECT OUC_DESC, OU_CODE FROM OUTLET WHERE MH_CODE = @p0", hoCode)
        End Function

        Public Function GetCounter(ByVal hoCode As String) As DataTable
            ' The given hospital's counters, code first, in no set order.
            Return DataAccess.Query("SELECT CN_CODE, CNC_DESC FROM COUNTER WHERE MH_CODE = @p0", hoCode)
        End Function

        Public Function GetPaymentModewiseAmount(ByVal slno As String) As DataTable
            ' One row per PAYMENT row of the bill. The bank and pay-type joins are LEFT, so a
            ' payment with neither still appears, with its codes and descriptions "" through
            ' COALESCE; the amount columns are not coalesced.
            Return DataAccess.Query("SELECT p.BPN_CASH AS cash, p.BPN_CARD AS card, p.BPN_CHEQUE AS cheque, p.BPN_CREDIT AS credit, p.BPN_BANK AS Bank, " &
                "COALESCE(p.BP_CODE, '') AS BP_code, COALESCE(p.BK_CODE, '') AS Bkc_code, COALESCE(b.BKC_DESC, '') AS BKC_DESC, " &
                "COALESCE(t.BPC_PAYTYPES, '') AS BPC_PAYTYPES FROM PAYMENT p LEFT JOIN BANK b ON b.BK_CODE = p.BK_CODE " &
                "LEFT JOIN PAYTYPE t ON t.BP_CODE = p.BP_CODE WHERE p.BM_SLNO = @p0", slno)
        End Function

        ''' <summary>
        ''' The bill's lines (billtype 'Bill') followed by the lines of one of its refunds
        ''' (billtype 'Refund'). Every row carries the bill's header and the refund's user; on
        ''' refund rows BM_NO is the refund number and the amount columns are the refund's.
        ''' </summary>
        Public Function PrintRefundBalncItem(ByVal bmcSlno As String, ByVal rfcSlno As String) As DataTable
            ' Both halves of the UNION ALL use this header, so they share the leading columns. A
            ' column added to one half's list must be added at the same position in the other.
            Dim header As String = "SELECT " & BillHeader & ", strftime('%d/%m/%Y %H:%M', m.BMD_DATE) AS billdate, us.USC_NAME AS usc_name, "
            ' The joins are inner, so only bill lines with a known procedure appear in either
            ' half.
            Dim joins As String = BillJoins & "JOIN BILLDETAIL d ON d.BM_SLNO = m.BM_SLNO JOIN PROCEDURES pd ON pd.PD_CODE = d.PD_CODE "
            ' @p0 is the bill and @p1 the refund. rf holds that refund's rows, and tot sums them
            ' into one row: GRO is refunded quantity times bill rate (2 units at 150 give 300),
            ' and AMT adds amount, tax and cess. UNION ALL takes its column names from the first
            ' half. So on refund rows, BDN_REFUNDAMT holds the line's copay refund and REFUNDAMT
            ' holds tot.AMT. RPN_TOTCOPAYMENT, bmn_credit and BMN_TOTDEDUCT hold the copay, credit
            ' and deduction totals, and BMC_CANCEL holds the refund's flag. 'Bill' sorts before
            ' 'Refund'. An unknown refund leaves only bill rows, with a null user.
            Return DataAccess.Query(
                "WITH rf AS (SELECT * FROM REFUND WHERE BM_SLNO = @p0 AND RF_SLNO = @p1), " &
                "tot AS (SELECT SUM(r.RFN_QTY * d.BDN_RATE) AS GRO, SUM(r.RFN_AMT + r.RFN_TAXAMT + r.RFN_CESSAMT) AS AMT, SUM(r.RFN_PTREFUND) AS PT, " &
                "SUM(r.RFN_CREDITREFUND) AS CR, SUM(r.RFN_COPAYREFUND) AS CO, SUM(r.RFN_DEDUCTREFUND) AS DE, SUM(r.RFN_SPLIT1) AS S1, " &
                "SUM(r.RFN_SPLIT2) AS S2, MAX(r.US_CODE) AS US FROM rf r JOIN BILLDETAIL d ON d.BM_SLNO = r.BM_SLNO AND d.BDN_CNT = r.BDN_CNT) " &
                header & "'Bill' AS billtype, d.BDN_CNT, pd.PDC_DESC, d.BDN_QTY AS PDN_QTY, d.BDN_RATE AS PDN_RATE, m.BM_NO, " &
                "d.BDN_DISAMT AS BMN_DISAMT, d.BDN_NETAMT AS BMN_NETAMT, m.BMN_GROAMT, d.BDN_TAXAMT AS RefundTaxAmt, d.BDN_TOTCESS AS Cessamt, " &
                "d.BDC_TAXDESC AS TaxDesc, 0 AS BDN_REFUNDAMT, 0 AS REFUNDAMT, COALESCE(rp.RPN_TOTCOPAYMENT, 0) AS RPN_TOTCOPAYMENT, m.BMN_CREDIT AS bmn_credit, m.BMN_TOTDEDUCT, " &
                "d.BDN_TAXSPLIT1 AS CGSTAMTMAST, d.BDN_TAXSPLIT2 AS SGSTAMTMAST, m.BMC_CANCEL, NULL AS refundDate, NULL AS RFC_REMARKS " &
                joins & "CROSS JOIN tot LEFT JOIN USERS us ON us.US_CODE = tot.US WHERE m.BM_SLNO = @p0 " &
                "UNION ALL " &
                header & "'Refund', d.BDN_CNT, pd.PDC_DESC, r.RFN_QTY, d.BDN_RATE, r.RF_NO, r.RFN_DISAMT, r.RFN_AMT, tot.GRO, r.RFN_TAXAMT, " &
                "r.RFN_CESSAMT, d.BDC_TAXDESC, r.RFN_COPAYREFUND, tot.AMT, tot.CO, tot.CR, tot.DE, tot.S1, tot.S2, r.RFC_CANCEL, r.RFD_DATE, r.RFC_REMARKS " &
                joins & "JOIN rf r ON r.BM_SLNO = d.BM_SLNO AND r.BDN_CNT = d.BDN_CNT CROSS JOIN tot LEFT JOIN USERS us ON us.US_CODE = tot.US " &
                "ORDER BY billtype, BDN_CNT", bmcSlno, rfcSlno)
        End Function

        ''' <summary>The investigations one doctor ordered for a patient on one date (yyyy-MM-dd).</summary>
        Public Function LoadInvestigationOrdersbyPntNoDate(ByVal ptNo As String, ByVal orderDate As Date, ByVal doCode As String) As DataTable
            ' The date is sent as yyyy-MM-dd text and compared with =, so only orders whose
            ' PRD_ORDERED_DATE is stored as exactly that text match. Orders whose patient or
            ' procedure row is missing drop out through the inner joins. Any sex code besides M
            ' and F, null included, reads Other.
            Return DataAccess.Query("SELECT o.PT_NO, COALESCE(sa.SAC_ALIAS, '') AS SAC_ALIAS, p.PTC_NAME AS ptc_ptname, p.PTN_YEARAGE AS PtAge, " &
                "CASE p.PTC_SEX WHEN 'M' THEN 'Male' WHEN 'F' THEN 'Female' ELSE 'Other' END AS PtGender, o.PRD_ORDERED_DATE, o.PRD_DATE, " &
                "o.PR_ORDERNO AS OrderNo, o.DO_CODE, dr.DOC_NAME AS doc_name, pd.PDC_DESC AS pdc_desc, o.PRN_QTY, o.PRC_REMARKS AS REMARKS " &
                "FROM INVESTIGATIONORDER o JOIN PATIENT p ON p.PT_NO = o.PT_NO LEFT JOIN SALUTATION sa ON sa.SA_CODE = p.SA_CODE " &
                "LEFT JOIN DOCTOR dr ON dr.DO_CODE = o.DO_CODE JOIN PROCEDURES pd ON pd.PD_CODE = o.PD_CODE " &
                "WHERE o.PT_NO = @p0 AND o.PRD_ORDERED_DATE = @p1 AND o.DO_CODE = @p2 ORDER BY o.PR_SLNO", ptNo, orderDate.ToString("yyyy-MM-dd"), doCode)
        End Function
    End Class

End Namespace
