' Each thing the page does, run against the page in its host, then the rules that these rest on
Public Class MicroBiologyRequestTests
    ''' <summary>
    ''' Matches a checkbox input marked checked; counting its matches on a page gives the number of
    ''' ticked specimens.
    ''' </summary>
    Private Const Checked As String = "type=""checkbox""[^>]*checked=""checked"""

    <Fact>
    Public Sub OpeningThePage_GoesToSignInWithoutSession_AndLoadsAfterSigningIn()
        ' A new client carries no session cookie, so CheckSession must send it to Login.aspx with
        ' a ReturnUrl. Signing in must then lead back to the page itself.
        Dim _Site As New SiteClient
        Dim _Login As String = _Site.GetPage(SiteClient.PageUrl)
        Assert.StartsWith("/Login.aspx?ReturnUrl=", _Site.LastUrl)
        Dim _Page As String = _Site.Post(_Site.LastUrl, _Login, "txtUserCode", "DOC1", "btSignIn", "Sign in")
        Assert.Equal(SiteClient.PageUrl, _Site.LastUrl)
        Assert.Contains("id=""TableMain""", _Page)
    End Sub

    <Fact>
    Public Sub InpatientBanner_ShowsPatientAdmissionAndBed()
        Dim PtNo As String = SiteClient.NewId()
        ' AddInpatient seeds 'mrs.', 'JANE DOE', 'F', 30 years, 0 months and 5 days, admitted
        ' 2026-12-01 14:05:09. The banner must show these as "Mrs. Jane Doe", "Female / 30Y 5D",
        ' with the zero months left out, and as 01/12/2026 02:05:09 PM.
        Dim _Page As String = SiteClient.SignedIn().GetPage(SiteClient.AddInpatient(PtNo))
        Assert.Contains(">Mrs. Jane Doe&nbsp;,&nbsp;  <span>Female / 30Y 5D</span>", _Page)
        Assert.Contains(">" & PtNo & "I</span>", _Page)
        Assert.Contains(">01/12/2026 02:05:09 PM</span>", _Page)
        Assert.Contains(">Ward C</span>", _Page)
        Assert.Contains("data-bedcode=""BC07"">C-7</span>", _Page)
        Assert.Contains(">Semi private</span>", _Page)
        Assert.Contains(">Room 7</span>", _Page)
    End Sub

    <Fact>
    Public Sub SpecimenLists_ShowTheMasterGroupedByType_AlsoWithOneSpecialType()
        ' Keeps the special rows' types so that Finally can restore them after the second pass
        ' rewrites them.
        Dim _Special As DataTable = SiteClient.Query("SELECT slno, type FROM microspecimen WHERE special")
        Try
            For Each _OneSpecialType As Boolean In {False, True}
                ' The second pass gives every special row the smallest special type, which covers
                ' the case of a single special group.
                If _OneSpecialType Then SiteClient.Query("UPDATE microspecimen SET type = (SELECT min(type) FROM microspecimen WHERE special) WHERE special")
                Dim _Expected As New StringBuilder, _Shown As New StringBuilder
                Dim _LastType As String = "", _Group As Integer = 0
                ' Ordering by special first lists all ordinary rows before the special ones. Only
                ' the first row of each type gets a label: ordinary groups count 1, 2, …, and
                ' special groups show their type upper-cased. Types A, A, B thus give the labels
                ' "1", "", "2".
                For Each _Row As DataRow In SiteClient.Query("SELECT type, description, slno, special FROM microspecimen ORDER BY special, type, slno").Rows
                    Dim _Label As String = ""
                    If _Row("type") <> _LastType Then
                        If Not _Row("special") Then _Group += 1
                        _Label = If(_Row("special"), _Row("type").ToUpper(), CStr(_Group))
                    End If
                    _LastType = _Row("type")
                    _Expected.AppendLine(_Label & "|" & _Row("description") & "|" & _Row("slno"))
                Next
                Dim _Page As String = SiteClient.SignedIn().GetPage(SiteClient.PageUrl)
                ' Reads each specimen row's label cell, description cell and the checkbox value,
                ' which is the slno.
                For Each _Match As Match In Regex.Matches(_Page, "<tr><td[^>]*>([^<]*)</td><td[^>]*>([^<]*)</td><td><input[^>]*value=""(\d+)""")
                    _Shown.AppendLine(_Match.Groups(1).Value & "|" & _Match.Groups(2).Value & "|" & _Match.Groups(3).Value)
                Next
                ' Comparing the whole joined text checks order as well as content.
                Assert.Equal(_Expected.ToString(), _Shown.ToString())
            Next
        Finally
            For Each _Row As DataRow In _Special.Rows
                SiteClient.Query("UPDATE microspecimen SET type = @p0 WHERE slno = @p1", _Row("type"), _Row("slno"))
            Next
        End Try
    End Sub

    <Fact>
    Public Sub NewOutpatientRequest_PrefillsClinicalNotesWithComplaints()
        Dim _Page As String = SiteClient.SignedIn().GetPage(SiteClient.AddOutpatient(SiteClient.NewId(), "Cough for a week", "Loss of appetite"))
        ' Each complaint becomes a line of the notes in edc_slno order; \r?\n accepts either line
        ' ending.
        Assert.Matches("id=""txtClinicalNotes""[^>]*>Cough for a week\r?\nLoss of appetite\r?\n</textarea>", _Page)
    End Sub

    <Fact>
    Public Sub SavingNewInpatientRequest_IsShownWhenReopened()
        Dim _Site As SiteClient = SiteClient.SignedIn()
        Dim Url As String = SiteClient.AddInpatient(SiteClient.NewId())
        ' Ticks two ordinary boxes and one special box with remarks, and sets the request type,
        ' notes and antibiotic; the request date goes both to the text box and to the hidden
        ' field.
        Assert.Contains(SiteClient.Saved, _Site.Save(Url, "txtReqdate", "16/12/2026 09:15 PM", "hidReqDate", "16/12/2026 09:15 PM", "rbtnlReqType", "U",
                                                     "chk0", "on", "txtremarks1", "first", "chk3", "on", "txtremarks6", "second",
                                                     "chks12", "on", "txtremarksp102", "third", "txtClinicalNotes", "Fever", "txtAntibioused", "Amoxicillin"))
        Dim _Page As String = _Site.GetPage(Url)
        For Each _Pattern As String In {"id=""chk0""[^>]*checked", "id=""chk3""[^>]*checked", "id=""chks12""[^>]*checked", ">first</textarea>", ">second</textarea>",
                                        ">third</textarea>", "value=""U"" checked", "id=""txtReqdate"" type=""text"" value=""16/12/2026 09:15 PM""", ">Fever</textarea>", ">Amoxicillin</textarea>"}
            Assert.Matches(_Pattern, _Page)
        Next
        ' Exactly three boxes must be ticked on reopening, so nothing beyond the saved selection
        ' is shown.
        Assert.Equal(3, Regex.Matches(_Page, Checked).Count)
    End Sub

    <Fact>
    Public Sub EditingSavedRequest_ReplacesSelectionUnderSameCodeAndEntryDate_ReopenedOrNot()
        Dim _Site As SiteClient = SiteClient.SignedIn()
        Dim PtNo As String = SiteClient.NewId(), Url As String = SiteClient.AddInpatient(PtNo)
        Dim _Reply As String = _Site.Save(Url, "hidReqDate", "16/12/2026 09:15 AM", "chk0", "on", "chk1", "on")
        Assert.Contains(SiteClient.Saved, _Reply)
        Dim _Before As DataRow = SiteClient.Query("SELECT pmn_code, pmd_entdate FROM microrequest WHERE pmc_ptno = @p0", PtNo).Rows(0)
        ' Waits more than a second, so that an entry date taken anew on a later save would differ
        ' in whole seconds and fail the check below.
        Threading.Thread.Sleep(1100)
        ' saved again from the reply, without reopening the page; then reopened and saved
        Assert.Contains(SiteClient.Saved, _Site.Post(Url, _Reply, "chk1", "on", "chk2", "on", "btSave", "Save"))
        ' The second edit reopens the page first, so it posts the dates freshly rendered from the
        ' stored rows.
        Assert.Contains(SiteClient.Saved, _Site.Save(Url, "chk2", "on", "txtremarks3", "changed", "chk3", "on"))
        Dim _After As DataTable = SiteClient.Query("SELECT pmn_code, pmn_slno, pmc_remarks, pmd_entdate FROM microrequest WHERE pmc_ptno = @p0 ORDER BY pmn_slno", PtNo)
        ' Only the last save's two specimens remain, which shows that each edit replaced the
        ' earlier rows rather than adding to them.
        Assert.Equal({3, 6}, _After.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("pmn_slno"))))
        Assert.Equal("changed", _After.Rows(0)("pmc_remarks"))
        For Each _Row As DataRow In _After.Rows
            ' Both edits must keep the first save's code and its entry date.
            Assert.Equal(_Before("pmn_code"), _Row("pmn_code"))
            Assert.Equal(_Before("pmd_entdate"), _Row("pmd_entdate"))
        Next
    End Sub

    <Fact>
    Public Sub SaveWarnings_StoreNothing()
        Dim _Site As SiteClient = SiteClient.SignedIn()
        Dim PtNo As String = SiteClient.NewId(), Url As String = SiteClient.AddInpatient(PtNo)
        ' Without hidReqDate the date warning comes first; the next save has a date but no ticked
        ' box, which gives the specimen warning.
        Assert.Contains("ShowError('Warning','Request date cannot be empty')", _Site.Save(Url, "chk0", "on"))
        Assert.Contains("ShowError('Warning','Select any specimen')", _Site.Save(Url, "hidReqDate", "16/12/2026 09:15 AM"))
        ' Neither warned save may leave a row behind.
        Assert.Equal(0, SiteClient.Query("SELECT * FROM microrequest WHERE pmc_ptno = @p0", PtNo).Rows.Count)
    End Sub

    <Fact>
    Public Sub DateStrings_ReadBackInThePagesTwoFormats_WhateverTheCulture()
        Dim _GenFunctions As New GenFunction, _Date As Date
        Dim _Culture As CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        ' A non-English culture checks that parsing and formatting do not follow the thread
        ' culture; Finally restores the thread's culture for later tests.
        Threading.Thread.CurrentThread.CurrentCulture = New CultureInfo("ko-KR")
        Try
            _GenFunctions.ConvertToDate("16/12/2026 12:05 AM", _Date, "dd/MM/yyyy hh:mm tt")
            Assert.Equal(New Date(2026, 12, 16, 0, 5, 0), _Date)
            Assert.Equal("01/02/2026 11:59:58 PM", _GenFunctions.GetDateString(New Date(2026, 2, 1, 23, 59, 58), "dd/MM/yyyy hh:mm:ss tt"))
            _GenFunctions.ConvertToDate("01/02/2026 11:59:58 PM", _Date, "dd/MM/yyyy hh:mm:ss tt")
            Assert.Equal(New Date(2026, 2, 1, 23, 59, 58), _Date)
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = _Culture
        End Try
    End Sub

    <Fact>
    Public Sub SavedRequests_StayWithTheirAdmissionVisitAndPatient()
        Dim _Site As SiteClient = SiteClient.SignedIn()
        Dim PtNo As String = SiteClient.NewId()
        ' Two requests of one patient, one under an admission and one under a visit, plus a
        ' request of another patient, each saved with a different box ticked.
        Dim Urls() As String = {SiteClient.AddInpatient(PtNo), SiteClient.AddOutpatient(PtNo), SiteClient.AddInpatient(SiteClient.NewId())}
        For i As Integer = 0 To 2
            Assert.Contains(SiteClient.Saved, _Site.Save(Urls(i), "hidReqDate", "16/12/2026 09:15 AM", "chk" & i, "on"))
        Next
        For i As Integer = 0 To 2
            Dim _Page As String = _Site.GetPage(Urls(i))
            ' Each page must show only its own box ticked, so requests do not leak across
            ' admission, visit or patient.
            Assert.Matches("id=""chk" & i & """[^>]*checked", _Page)
            Assert.Equal(1, Regex.Matches(_Page, Checked).Count)
        Next
    End Sub

    <Fact>
    Public Sub FailingLoad_IsLogged_AndThePageStillRenders()
        Dim IpNo As String = SiteClient.NewId()
        ' Only an unknown IPNo is given, so loading the inpatient data fails; the page must still
        ' render its main table.
        Dim _Page As String = SiteClient.SignedIn().GetPage(SiteClient.PageUrl & "IPNo=" & IpNo)
        Assert.Contains("id=""TableMain""", _Page)
        ' The log path climbs from the test binaries to src/App_Data, so the site's LogFile
        ' setting must resolve there.
        Dim LogFile As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../src/App_Data/MicroBiology.log")
        Assert.Matches("Method : LoadInPatientInfo .*IPNo=" & IpNo, File.ReadAllText(LogFile))
    End Sub
End Class
