Namespace Cylaza.Mediware.CAS.Domain
    ' An outpatient consultation; OpnKey is 0 where there is none
    Public Class OpConsultDto
        Public Property OpnKey As Integer
    End Class
End Namespace
