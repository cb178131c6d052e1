Namespace Cylaza.Sysatro.CAS.Domain

    Public Class HospitalDto
        Public Property HospitalCode As String
    End Class

    Public Class PortalUserDto
        ''' <summary>
        ''' ValidateAndInsertUser leaves this at its default 0 when the credentials match no user,
        ''' and the sign-in page tests for 0.
        ''' </summary>
        Public Property PunCode As Long
        Public Property UserName As String
        Public Property PatientNo As String
        Public Property DisplayName As String
        Public Property Balance As Decimal
    End Class

End Namespace
