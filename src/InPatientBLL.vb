Namespace Cylaza.Mediware.CAS.Core
    Public Class InPatientBLL
        Public Function GetPatientBedInfoById(ByVal IpNo As String, ByVal Option1 As String) As DataTable
            ' Returns the admission and bed row of one IP number, or an empty table when none
            ' matches; a Nothing IpNo is matched as an empty string.
            Return DataAccess.GetDataTable("SELECT admission_date, nursing_station, bed_number, bedcode, room_type, rmc_desc FROM ipadmission WHERE ipno = @p0", IpNo)
        End Function
    End Class
End Namespace
