Namespace Cylaza.Mediware.CAS.Core
    Public Class OpConsultBLL
        ''' <summary>
        ''' Only the first matching row's key is used when several match. OpnKey stays 0 when none
        ''' match, and the caller must check for that.
        ''' </summary>
        Public Function GetOpConsultation(ByVal VisitNo As String, ByVal PtNo As String, ByVal DoCode As String, ByVal Option1 As String) As OpConsultDto
            Dim _OpConsultDto As New OpConsultDto
            Dim _dtConsultation As DataTable = DataAccess.GetDataTable("SELECT opn_key FROM opconsult WHERE vsc_slno = @p0 AND ptc_ptno = @p1 AND docode = @p2", VisitNo, PtNo, DoCode)
            If _dtConsultation.Rows.Count > 0 Then
                _OpConsultDto.OpnKey = CInt(_dtConsultation.Rows(0).Item("opn_key"))
            End If
            Return _OpConsultDto
        End Function

        ''' <summary>
        ''' Returns the complaint remarks of one consultation in edc_slno order, or an empty table
        ''' when it has none.
        ''' </summary>
        Public Function GetComplaintsAndHistory(ByVal OpnKey As Integer) As DataTable
            Return DataAccess.GetDataTable("SELECT edc_remarks FROM opcomplaint WHERE opn_key = @p0 ORDER BY edc_slno", OpnKey)
        End Function
    End Class
End Namespace
