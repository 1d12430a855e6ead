' Test helper: drives the running site as a browser does (cookies, the form's hidden fields, posts),
' and arranges and reads rows in its database
Public Class SiteClient
    Public Const Site As String = "http://127.0.0.1:8080"
    Public Const PageUrl As String = "/MicroBiologyRequest.aspx?"
    Public Const Saved As String = "ShowError('Info','Data saved successfully')"
    Private ReadOnly _Client As New HttpClient(New HttpClientHandler With {.CookieContainer = New CookieContainer()})
    Public LastUrl As String

    Public Shared Function SignedIn() As SiteClient
        Dim _Site As New SiteClient
        _Site.Post("/Login.aspx?ReturnUrl=%2fMicroBiologyRequest.aspx", _Site.GetPage("/Login.aspx"), "txtUserCode", "DOC1", "btSignIn", "Sign in")
        Return _Site
    End Function

    Public Function GetPage(ByVal Url As String) As String
        Return Answer(_Client.GetAsync(Site & Url).Result)
    End Function

    ' Posts the form of Page to Url: its hidden fields, then the given names and values in pairs
    Public Function Post(ByVal Url As String, ByVal Page As String, ByVal ParamArray Fields() As String) As String
        Dim _Fields As New Dictionary(Of String, String)
        For Each _Input As Match In Regex.Matches(Page, "<input[^>]*type=""hidden""[^>]*>")
            _Fields(Attribute(_Input.Value, "name")) = Attribute(_Input.Value, "value")
        Next
        For i As Integer = 0 To Fields.Length - 1 Step 2
            _Fields(Fields(i)) = Fields(i + 1)
        Next
        Return Answer(_Client.PostAsync(Site & Url, New FormUrlEncodedContent(_Fields)).Result)
    End Function

    ' Opens the page at Url and saves it with the given fields
    Public Function Save(ByVal Url As String, ByVal ParamArray Fields() As String) As String
        Return Post(Url, GetPage(Url), Fields.Concat({"btSave", "Save"}).ToArray())
    End Function

    Private Function Answer(ByVal Response As HttpResponseMessage) As String
        LastUrl = Response.RequestMessage.RequestUri.PathAndQuery
        Return Response.Content.ReadAsStringAsync().Result
    End Function

    Private Shared Function Attribute(ByVal Tag As String, ByVal Name As String) As String
        Return WebUtility.HtmlDecode(Regex.Match(Tag, "\b" & Name & "=""([^""]*)""").Groups(1).Value)
    End Function

    Public Shared Function NewId() As String
        Return "T" & Guid.NewGuid().ToString("N").Substring(0, 9)
    End Function

    Public Shared Function Query(ByVal Sql As String, ByVal ParamArray Values() As Object) As DataTable
        Dim _Table As New DataTable
        Using _Connection As New NpgsqlConnection("Host=127.0.0.1;Database=microbio;Username=microbio;Password=microbio"),
              _Command As New NpgsqlCommand(Sql, _Connection), _Adapter As New NpgsqlDataAdapter(_Command)
            For i As Integer = 0 To Values.Length - 1
                _Command.Parameters.AddWithValue("p" & i, Values(i))
            Next
            _Adapter.Fill(_Table)
        End Using
        Return _Table
    End Function

    Private Shared Sub AddPatient(ByVal PtNo As String)
        Query("INSERT INTO patient VALUES (@p0, 'mrs.', 'JANE DOE', 'F', 30, 0, 5) ON CONFLICT DO NOTHING", PtNo)
    End Sub

    ' Adds the patient with an admission (IP number: PtNo & "I"); returns the address of its inpatient request
    Public Shared Function AddInpatient(ByVal PtNo As String) As String
        AddPatient(PtNo)
        Query("INSERT INTO ipadmission VALUES (@p0, @p1, '2026-12-01 14:05:09', 'Ward C', 'C-7', 'BC07', 'Semi private', 'Room 7')", PtNo & "I", PtNo)
        Return PageUrl & "Pt_No=" & PtNo & "&IPNo=" & PtNo & "I&DoCode=D01&PdCode=PD1"
    End Function

    ' Adds the patient with an outpatient consultation (visit: PtNo & "V") and its complaints; returns the address of its request
    Public Shared Function AddOutpatient(ByVal PtNo As String, ByVal ParamArray Complaints() As String) As String
        AddPatient(PtNo)
        Dim _OpnKey As Object = Query("INSERT INTO opconsult (vsc_slno, ptc_ptno, docode) VALUES (@p0, @p1, 'D01') RETURNING opn_key", PtNo & "V", PtNo).Rows(0)(0)
        For Each _Complaint As String In Complaints
            Query("INSERT INTO opcomplaint (opn_key, edc_remarks) VALUES (@p0, @p1)", _OpnKey, _Complaint)
        Next
        Return PageUrl & "Pt_No=" & PtNo & "&VisitNo=" & PtNo & "V&DoCode=D01&PdCode=PD1"
    End Function
End Class
