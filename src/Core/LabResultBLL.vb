Namespace Cylaza.Sysatro.CAS.Core

    Public Class LabResultBLL
        Public Function GetLabOutLet(hoCode As String) As String
            Dim dt = GetTable("SELECT lb_code FROM hospital WHERE mh_code = @p0", hoCode)
            ' The result is the lb_code of the first matching hospital, or "" when the code
            ' matches none.
            Return If(dt.Rows.Count > 0, dt.Rows(0)("lb_code").ToString, "")
        End Function

        ' The name and report of each test in the print data (columns BmcSlno, BmcCnt).
        Public Function GetRadiologyReports(printData As DataTable) As DataTable
            Dim dt As New DataTable("Data")
            For Each dr As DataRow In printData.Rows
                ' One query runs per print row. Merge appends each result to dt, which takes its
                ' columns from the first result. CAST turns the bound values into int whatever
                ' their .NET type.
                dt.Merge(GetTable("SELECT pdc_desc, report FROM rad_result WHERE bmc_slno = CAST(@p0 AS int) AND bmc_cnt = CAST(@p1 AS int)",
                                  dr("BmcSlno"), dr("BmcCnt")))
            Next
            Return dt
        End Function
    End Class

End Namespace
