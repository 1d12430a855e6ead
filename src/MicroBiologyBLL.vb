Namespace Cylaza.Mediware.CAS.Core
    Public Class MicroBiologyBLL
        Private Const SpecimenSql As String = "SELECT type, description, slno AS {0} FROM microspecimen WHERE special = @p0 ORDER BY type, slno"
        ' A request is found by department, patient, PRSlno, OP/IP and the IP number or the visit number
        Private Const RequestKey As String = "pmc_pdcode = @p0 AND pmc_ptno = @p1 AND pmc_prslno = @p2 AND pmc_opip = @p3 AND pmc_ipvisitno = @p4"

        Public Function GetMicroBiologySpecimens() As DataTable
            Return DataAccess.GetDataTable(String.Format(SpecimenSql, "slno_specimens"), False)
        End Function

        Public Function GetMicroBiologySpecialSpecimens() As DataTable
            Return DataAccess.GetDataTable(String.Format(SpecimenSql, "slno_special"), True)
        End Function

        Public Function GetSpecimens(ByVal PdCode As String, ByVal PtNo As String, ByVal IpNo As String, ByVal PRSlno As String, ByVal VisitNo As String) As DataTable
            Return DataAccess.GetDataTable("SELECT * FROM microrequest WHERE " & RequestKey & " ORDER BY pmn_code, pmn_slno",
                                           PdCode, PtNo, PRSlno, If(IpNo <> "", "IP", "OP"), If(IpNo <> "", IpNo, VisitNo))
        End Function

        ''' <summary>
        ''' Header supplies the request-wide columns, and each item of Specimens supplies one row.
        ''' It returns True only after Commit. Any exception is logged and returns False, and
        ''' because the transaction is then disposed without Commit, no partial delete or insert
        ''' stays.
        ''' </summary>
        Public Function SaveMicroBiorequest(ByVal Specimens As List(Of MicroBiologyDTO), ByVal Header As MicroBiologyDTO) As Boolean
            Try
                Using _Connection As NpgsqlConnection = DataAccess.OpenConnection(), _Transaction As NpgsqlTransaction = _Connection.BeginTransaction()
                    Dim _PMNCode As Integer = Header.PMNCode
                    Dim _EntryDate As Date = Header.EntryDate
                    Dim _VisitDate As Date = Header.VisitDate
                    ' "N" marks a new request, which takes a fresh code from the sequence. Any
                    ' other PageMode edits the request under Header.PMNCode.
                    If Header.PageMode = "N" Then
                        _PMNCode = CInt(DataAccess.NewCommand("SELECT nextval('microrequest_code_seq')", _Connection).ExecuteScalar())
                        ' whole seconds, as the page shows the entry date and posts it back
                        _EntryDate = Date.Now
                        ' Subtracting the ticks past the whole second truncates the value. For
                        ' example, 12:00:05.7 becomes 12:00:05.0, which matches what the page
                        ' shows and posts back.
                        _EntryDate = _EntryDate.AddTicks(-(_EntryDate.Ticks Mod TimeSpan.TicksPerSecond))
                        _VisitDate = _EntryDate
                    Else
                        ' the page posts no entry or visit date when it saves again without reloading: the stored ones stay
                        Using _Reader As NpgsqlDataReader = DataAccess.NewCommand("DELETE FROM microrequest WHERE pmn_code = @p0 RETURNING pmd_entdate, pmd_vstdate", _Connection, _PMNCode).ExecuteReader()
                            If _Reader.Read() Then
                                ' An unposted Date equals Nothing, that is Date.MinValue. When no
                                ' row was deleted, Read is False and the posted dates stay.
                                If _EntryDate = Nothing Then _EntryDate = _Reader.GetDateTime(0)
                                If _VisitDate = Nothing Then _VisitDate = _Reader.GetDateTime(1)
                            End If
                        End Using
                    End If
                    ' Each specimen gives one row under the same code and dates. An empty list in
                    ' an edit leaves the code with no rows.
                    For Each _Specimen As MicroBiologyDTO In Specimens
                        DataAccess.NewCommand("INSERT INTO microrequest (pmc_pdcode, pmc_ptno, pmc_prslno, pmc_opip, pmc_ipvisitno, pmn_code, pmn_slno, pmc_remarks, pmc_reqtype, pmc_clinicalnotes, pmc_antibiotic, pmd_reqdate, pmd_entdate, pmd_vstdate, pmc_docode) " &
                                              "VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10, @p11, @p12, @p13, @p14)", _Connection,
                                              Header.pdcode, Header.PatientNo, Header.PRSLno, Header.OPIP, If(Header.OPIP = "IP", Header.IpNo, Header.VscSlno),
                                              _PMNCode, _Specimen.SpecimenNo, _Specimen.Remarks, Header.ReqType, Header.ClinicalNotes, Header.AntiBioticUsed,
                                              Header.Reqdate, _EntryDate, _VisitDate, Header.Docode).ExecuteNonQuery()
                    Next
                    _Transaction.Commit()
                End Using
                Return True
            Catch ex As Exception
                Dim _GenFunctions As New GenFunction
                ' The log entry names this method through reflection and leaves the page and user
                ' lines out.
                _GenFunctions.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message, ex, "", "")
                Return False
            End Try
        End Function
    End Class
End Namespace
