Namespace Cylaza.Mediware.CAS.Core
    Public Class PatientBLL
        Public Function GetPatientById(ByVal PatientNo As String, ByVal Option1 As String, ByVal Option2 As String, ByVal Option3 As String, ByVal Option4 As String) As DataTable
            ' Returns one row of title, name, sex and age in years, months and days, or an empty
            ' table when the patient number is unknown.
            Return DataAccess.GetDataTable("SELECT ptc_title, ptc_ptname, ptc_sex, ptn_yearage, ptn_monthage, ptn_dayage FROM patient WHERE ptc_ptno = @p0", PatientNo)
        End Function
    End Class
End Namespace
