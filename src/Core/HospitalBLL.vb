Imports Cylaza.Sysatro.CAS.Domain

Namespace Cylaza.Sysatro.CAS.Core

    ' The hospitals of the group; the first by code is the portal's own.
    Public Class HospitalBLL
        Public Function Retrieve(criteria As Criteria) As List(Of HospitalDto)
            ' Each row becomes a HospitalDto in mh_code order, so index 0 is the lowest code (H1
            ' before H2). With no rows the list is empty.
            Return criteria.Retrieve("SELECT mh_code FROM hospital", "mh_code").Rows.Cast(Of DataRow) _
                .Select(Function(r) New HospitalDto With {.HospitalCode = r("mh_code")}).ToList
        End Function
    End Class

    Public Class MultiHospitalBLL
        Public Function RetrieveAsDt(criteria As Criteria) As DataTable
            ' This is the same query ordered the same way, but it keeps the raw table with the
            ' name column for binding.
            Return criteria.Retrieve("SELECT mh_code, multihospitalname FROM hospital", "mh_code")
        End Function
    End Class

End Namespace
