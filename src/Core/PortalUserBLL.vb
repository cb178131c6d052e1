Imports Cylaza.Sysatro.CAS.Domain

Namespace Cylaza.Sysatro.CAS.Core

    Public Class PortalUserBLL

        Public Function GetPortalSettings(hoCode As String) As DataTable
            Return GetTable("SELECT psc_distributed, psc_resultafterdrview FROM portal_settings WHERE psc_hocode = @p0", hoCode)
        End Function

        Public Function GetLinkedPatients(punCode As Long) As DataTable
            Return GetTable("SELECT l.pt_no, coalesce(p.ptc_name, l.pt_no) AS patientname, l.ppn_active FROM portal_patient_link l " &
                            "LEFT JOIN patient p ON p.pt_no = l.pt_no WHERE l.ppn_puncode = @p0 ORDER BY l.pt_no", punCode)
        End Function

        ' One row a radiology test on the hospital's bills of a patient linked to the user ("A": of all of them);
        ' ptType "A" all, "O" OP only, "I" IP only.
        Public Function GetRadiologyResultBillsData(ptNo As String, ptType As String, punCode As Long, hoCode As String) As DataTable
            Return GetTable("SELECT b.bm_no, b.bmc_slno, b.bmd_date, b.pt_no, p.ptc_name, b.bmc_ipopind, r.scan_entered, r.scan_checked, " &
                            "r.scan_doctorview, r.pdc_desc, r.bmc_cnt, r.pd_code, r.tsc_pdcodesub, r.pg_code " &
                            "FROM bill b JOIN patient p ON p.pt_no = b.pt_no JOIN rad_result r ON r.bmc_slno = b.bmc_slno " &
                            "JOIN portal_patient_link l ON l.pt_no = b.pt_no AND l.ppn_puncode = @p2 AND l.ppn_active = 1 " &
                            "WHERE (@p0 = 'A' OR b.pt_no = @p0) AND (@p1 = 'A' OR left(b.bmc_ipopind, 1) = @p1) AND b.ho_code = @p3 " &
                            "ORDER BY b.bmd_date DESC, r.bmc_cnt", ptNo, ptType, punCode, hoCode)
        End Function

        ' Records each row of the table as viewed from the portal, with the print status given.
        Public Function UpdateTestResultView(dt As DataTable, printStat As String, remarks As String) As Object
            For Each dr As DataRow In dt.Rows
                Execute("INSERT INTO portal_result_view (bmc_slno, bmc_cnt, print_stat, remarks) VALUES (CAST(@p0 AS int), CAST(@p1 AS int), @p2, @p3)",
                        dr("BmcSlno"), dr("BmcCnt"), printStat, remarks)
            Next
            Return True
        End Function

        ' Checks the credentials for the hospital in Session("HoCode"); a user known at another hospital of the group
        ' and not yet at this one is inserted for it. PunCode is 0 when they are wrong.
        Public Function ValidateAndInsertUser(userName As String, password As String) As PortalUserDto
            Dim hoCode As String = HttpContext.Current.Session("HoCode")
            Execute("INSERT INTO portal_user (pun_code, ho_code, username, password, pt_no, display_name, balance) " &
                    "SELECT pun_code, @p2, username, password, pt_no, display_name, balance FROM portal_user WHERE username = @p0 AND password = @p1 " &
                    "AND NOT EXISTS (SELECT 1 FROM portal_user WHERE username = @p0 AND ho_code = @p2) LIMIT 1", userName, password, hoCode)
            Dim dt = GetTable("SELECT pun_code, username, pt_no, display_name, balance FROM portal_user " &
                              "WHERE username = @p0 AND password = @p1 AND ho_code = @p2", userName, password, hoCode)
            If dt.Rows.Count = 0 Then Return New PortalUserDto
            Dim dr = dt.Rows(0)
            Return New PortalUserDto With {.PunCode = dr("pun_code"), .UserName = dr("username"), .PatientNo = dr("pt_no"),
                                           .DisplayName = dr("display_name"), .Balance = dr("balance")}
        End Function

    End Class

End Namespace
