Namespace Cylaza.Mediware.CAS.Domain

    ''' <summary>
    ''' Every row repeats the voucher's fields. Detail lines are joined inner, so a voucher with no
    ''' lines returns no rows. The counter join is LEFT, so an unknown counter leaves Bcc_desc null.
    ''' Lines come in PCD_CNT order.
    ''' </summary>
    Public Class BillPettyCashBLL

        ''' <summary>One row per item of the voucher, with the voucher's fields repeated.</summary>
        Public Function BillPettyCashPrint(ByVal pccSlno As String) As DataTable
            Return DataAccess.Query("SELECT p.PC_NO, p.PCD_DATE, p.PCC_TYPE AS cashtype, p.PCC_CANCEL, d.PCC_DESC AS pcc_desc, " &
                                    "d.PCN_AMOUNT AS totamt, c.CNC_DESC AS Bcc_desc FROM PETTYCASH p " &
                                    "JOIN PETTYCASHDETAIL d ON d.PC_SLNO = p.PC_SLNO LEFT JOIN COUNTER c ON c.CN_CODE = p.CN_CODE " &
                                    "WHERE p.PC_SLNO = @p0 ORDER BY d.PCD_CNT", pccSlno)
        End Function
    End Class

End Namespace
