Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports Cylaza.Mediware.CAS.Domain
Imports Cylaza.Mediware.CAS.Core
Imports System.Reflection
Imports System.Text

''' <summary>
''' Web form for entering or editing a microbiology request, either for an inpatient (identified by
''' IPNo) or for an outpatient visit (VisitNo), with patient and request identifiers read from
''' request values. On the first load it fills the patient header. It then either loads the saved
''' request in edit mode or starts a new one, prefilling clinical notes from the visit's chief
''' complaints. The standard and special specimen tables are built in code on every request, because
''' the save handler finds their checkboxes and remark boxes by generated IDs and reads their posted
''' values. Hidden fields carry the page mode, the request code and the saved dates between
''' postbacks. Client script calls are registered through the ScriptManager so they also run after
''' partial updates.
''' </summary>
Public Class NS_MicroBiologyRequest
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState

    Protected WithEvents ScriptManager1 As Global.System.Web.UI.ScriptManager
    Protected WithEvents divLoadMessage As Global.System.Web.UI.UpdateProgress
    Protected WithEvents lblTitle As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    ''' <summary>
    ''' Set to "Y" by LoadSpecimens when any standard specimen already has a saved row. This lets
    ''' the save's first selection check pass without a new tick.
    ''' </summary>
    Protected WithEvents hdnsaved As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents divLbl_pId As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents divLbl_IpNo As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents divLbl_NursingStation As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents PatinetInfoLeftContainer As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents divLbl_PatientName As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents divLbl_AdmitDate As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents divLbl_RoomType As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents Div_Room As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents divLbl_BedNo As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents PatinetInfoRightContainer As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents UpdatePanel1 As Global.System.Web.UI.UpdatePanel
    Protected WithEvents txtReqdate As Global.System.Web.UI.HtmlControls.HtmlInputText
    ''' <summary>
    ''' Holds the request date in "dd/MM/yyyy hh:mm tt". The save reads the date from here, not from
    ''' txtReqdate, and stops when it is empty.
    ''' </summary>
    Protected WithEvents hidReqDate As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents rbtnlReqType As Global.System.Web.UI.WebControls.RadioButtonList
    ''' <summary>
    ''' Receives the standard specimen table built by LoadSpecimens, which clears and rebuilds it on
    ''' every load.
    ''' </summary>
    Protected WithEvents plcMicroSpecimen As Global.System.Web.UI.WebControls.PlaceHolder
    Protected WithEvents txtClinicalNotes As Global.System.Web.UI.HtmlControls.HtmlTextArea
    Protected WithEvents txtAntibioused As Global.System.Web.UI.HtmlControls.HtmlTextArea
    ''' <summary>
    ''' Receives the special specimen table built by LoadSpecialSpecimens.
    ''' </summary>
    Protected WithEvents plcSpecial As Global.System.Web.UI.WebControls.PlaceHolder
    ''' <summary>
    ''' "N" for a new request, "E" when a saved request exists. It decides whether the save sends
    ''' the request code and the saved dates.
    ''' </summary>
    Protected WithEvents hidPageMode As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    ''' <summary>
    ''' Code of the saved request in edit mode. The save converts it with CInt, so it must be
    ''' numeric whenever the mode is "E".
    ''' </summary>
    Protected WithEvents hidPMNCode As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    ''' <summary>
    ''' Saved entry date in "dd/MM/yyyy hh:mm:ss tt", sent back unchanged in edit mode.
    ''' </summary>
    Protected WithEvents hidEntrydate As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    ''' <summary>
    ''' Saved visit date in "dd/MM/yyyy hh:mm:ss tt", sent back unchanged in edit mode.
    ''' </summary>
    Protected WithEvents hidvisitDate As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents UpdatePanel2 As Global.System.Web.UI.UpdatePanel
    Protected WithEvents btSave As Global.System.Web.UI.WebControls.Button
    Protected WithEvents updatepanelButtons As Global.System.Web.UI.UpdatePanel
    Protected WithEvents formMicroBioRequest As Global.System.Web.UI.HtmlControls.HtmlForm

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' The session check runs on every request, postbacks included, before any data is loaded.
        Dim _GenFunctions As GenFunction
        _GenFunctions = New GenFunction
        _GenFunctions.CheckSession()
        ' Header and saved request values are set only on the first request; on postbacks they
        ' come back through view state and posted form values.
        If Not Page.IsPostBack Then
            ' The patient header is filled only for inpatients.
            If Request("IPNo") <> "" Then
                LoadInPatientInfo()
            End If
            LoadMicroBiorequest()
        End If
        ' The specimen tables are dynamic controls, so they are rebuilt on every request,
        ' postbacks included. Without this the click handler would run with no such controls,
        ' FindControl would find nothing, and ticked boxes and remarks would be lost.
        LoadSpecimens()
        LoadSpecialSpecimens()
        ' The date picker script is registered on every request, so it also runs after partial
        ' postbacks.
        RunScript("Initializedatepicker();")
    End Sub
    ''' <summary>
    ''' Loads a saved request for this patient into the form or, when none exists, prepares a new
    ''' one. Dates are written in the same patterns that SaveMicroBiologyRequest parses, so changing
    ''' a pattern here needs the matching change there.
    ''' </summary>
    Public Sub LoadMicroBiorequest()
        Dim _MicroBiologyBLL As New MicroBiologyBLL
        Dim _dtMicrobiologyRequest As New DataTable
        Dim _GenFunctions As New GenFunction
        Try
            ' Inpatients are looked up without a visit number; outpatients pass VisitNo.
            If Request("IPNo") <> "" Then
                _dtMicrobiologyRequest = _MicroBiologyBLL.GetSpecimens(Request("PdCode"), Request("Pt_No"), Request("IPNo"), Request("prslno"), "")
            Else
                _dtMicrobiologyRequest = _MicroBiologyBLL.GetSpecimens(Request("PdCode"), Request("Pt_No"), Request("IPNo"), Request("prslno"), Request("VisitNo"))
            End If
            ' Any returned row means edit mode. The header values all come from the first row,
            ' while LoadSpecimens uses the rows per specimen.
            If _dtMicrobiologyRequest IsNot Nothing AndAlso _dtMicrobiologyRequest.Rows.Count > 0 Then
                Dim _drMicroBio As DataRow = _dtMicrobiologyRequest.Rows(0)
                If Not IsDBNull(_drMicroBio.Item("PMC_REQTYPE")) Then
                    Me.rbtnlReqType.SelectedValue = CType(_drMicroBio.Item("PMC_REQTYPE"), String)
                End If
                If Not IsDBNull(_drMicroBio.Item("PMC_CLINICALNOTES")) Then
                    Me.txtClinicalNotes.Value = CType(_drMicroBio.Item("PMC_CLINICALNOTES"), String)
                End If
                If Not IsDBNull(_drMicroBio.Item("PMC_ANTIBIOTIC")) Then
                    Me.txtAntibioused.Value = CType(_drMicroBio.Item("PMC_ANTIBIOTIC"), String)
                End If
                ' LoadSpecimens sets mode and code again on the same request from the same lookup.
                hidPageMode.Value = "E"
                hidPMNCode.Value = CType(_drMicroBio.Item("PMN_CODE"), String)

                If Not IsDBNull(_drMicroBio.Item("PMD_REQDATE")) Then
                    ' The visible box and the hidden field get the same string; the save reads
                    ' only the hidden one.
                    txtReqdate.Value = _GenFunctions.GetDateString(CType(_drMicroBio.Item("PMD_REQDATE"), Date), "dd/MM/yyyy hh:mm tt")
                    hidReqDate.Value = _GenFunctions.GetDateString(CType(_drMicroBio.Item("PMD_REQDATE"), Date), "dd/MM/yyyy hh:mm tt")
                End If
                If Not IsDBNull(_drMicroBio.Item("PMD_ENTDATE")) Then
                    hidEntrydate.Value = _GenFunctions.GetDateString(CType(_drMicroBio.Item("PMD_ENTDATE"), Date), "dd/MM/yyyy hh:mm:ss tt")
                End If

                If Not IsDBNull(_drMicroBio.Item("PMD_VSTDATE")) Then
                    hidvisitDate.Value = _GenFunctions.GetDateString(CType(_drMicroBio.Item("PMD_VSTDATE"), Date), "dd/MM/yyyy hh:mm:ss tt")
                End If
            Else
                ' No saved rows means new mode. For outpatient visits the clinical notes start
                ' from the visit's chief complaints.
                hidPageMode.Value = "N"
                If Request("VisitNo") <> "" Then
                    Dim dtChiefComplaints As New DataTable
                    Dim _DiagnosisBLL As New DiagnosisBLL
                    Dim _OpConsultDto As New OpConsultDto
                    Dim _OpConsultBLL As New OpConsultBLL
                    Dim _MedRecordString As New StringBuilder
                    ' The consultation is fetched by visit, patient and doctor; its key then
                    ' selects the complaint and history rows.
                    _OpConsultDto = _OpConsultBLL.GetOpConsultation(Request("VisitNo"), Request("pt_no"), Request("DoCode"), "N")
                    dtChiefComplaints = _OpConsultBLL.GetComplaintsAndHistory(_OpConsultDto.OpnKey)
                    If dtChiefComplaints.Rows.Count > 0 Then
                        ' Each EDC_REMARKS value becomes its own line. For example, rows "Fever"
                        ' and "Cough" give "Fever", newline, "Cough", newline.
                        For Each drchief As DataRow In dtChiefComplaints.Rows
                            _MedRecordString.AppendLine(CStr(drchief.Item("EDC_REMARKS")))
                        Next
                        Me.txtClinicalNotes.Value = _MedRecordString.ToString
                        _MedRecordString.Clear()
                    End If
                End If
            End If
        Catch ex As Exception
            ' Failures are logged with the method name, message and raw URL and are not shown to
            ' the user. Fields set before the failure keep their values.
            _GenFunctions.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub
    ''' <summary>
    ''' Fills the patient header from the patient record and, when an IP number is present, from the
    ''' bed record. Pt_No is expected in the request; if it is missing, the Length call throws and
    ''' the catch logs it, leaving the header empty.
    ''' </summary>
    Private Sub LoadInPatientInfo(Optional ByVal ReqNo As String = "", Optional ByVal LabCode As String = "", Optional ByVal DocCode As String = "", Optional ByVal DocName As String = "")
        Dim admitdate As String
        Dim gender As String = ""
        Dim _GenFunctions As New GenFunction
        Dim _PatientBLL As New PatientBLL
        Dim _InPatientBLL As New InPatientBLL
        Dim _Pt_No As String
        Dim _Ipno As String
        Dim _DoCode As String
        Dim bedno As String

        Dim RoomType As String
        Dim _DtPatientInfo As New DataTable
        Dim _DtPatientBedInfo As New DataTable
        _Pt_No = Request("Pt_No")
        _Ipno = Request("IpNo")
        ' The admit date starts as the request value and is replaced below by the bed record's
        ' admission date when that lookup returns a row.
        admitdate = Request("AdmitDate")
        _DoCode = Request("DoCode")
        Try
            If _Pt_No.Length > 0 Then
                _DtPatientInfo = _PatientBLL.GetPatientById(_Pt_No, "", "", "", "")
                If _DtPatientInfo.Rows.Count > 0 Then
                    Me.divLbl_pId.InnerText = _Pt_No
                    ' Dots are removed from the title, then ". " and the name are appended and the
                    ' whole is put in proper case. For example, title "MR." and name "SAMPLE
                    ' PATIENT" give "Mr. Sample Patient".
                    Dim name As String = StrConv(_DtPatientInfo.Rows(0).Item("PTC_TITLE").ToString().Replace(".", "") & ". " & _DtPatientInfo.Rows(0).Item("PTC_PTNAME"), VbStrConv.ProperCase)

                    Me.divLbl_AdmitDate.InnerText = admitdate
                    ' Unmapped sex codes fall to "Other", so the gender text is never empty after
                    ' this block.
                    Select Case _DtPatientInfo.Rows(0).Item("PTC_SEX")
                        Case "M"
                            gender = "Male"
                        Case "F"
                            gender = "Female"
                        Case "T"
                            gender = "Transgender"
                        Case "O"
                            gender = "Other"
                        Case Else
                            gender = "Other"
                    End Select

                    ' Age parts above zero are appended. " / " follows the sex only before years,
                    ' and a space separates later parts. Sex "M" with 34 years, 2 months and 0
                    ' days gives "Male / 34Y 2M"; sex "F" with 0 years, 5 months and 12 days gives
                    ' "Female 5M 12D".
                    If _DtPatientInfo.Rows(0).Item("PTN_YEARAGE") > 0 Then
                        If (gender <> "") Then gender = gender + " / "
                        gender = gender & _DtPatientInfo.Rows(0).Item("PTN_YEARAGE") & "Y"
                    End If
                    If _DtPatientInfo.Rows(0).Item("PTN_MONTHAGE") > 0 Then
                        If (gender <> "") Then gender = gender + " "
                        gender = gender & _DtPatientInfo.Rows(0).Item("PTN_MONTHAGE") & "M"
                    End If
                    If _DtPatientInfo.Rows(0).Item("PTN_DAYAGE") > 0 Then
                        If (gender <> "") Then gender = gender + " "
                        gender = gender & _DtPatientInfo.Rows(0).Item("PTN_DAYAGE") & "D"
                    End If
                    ' Written as HTML so the gender part sits in its own span after the name,
                    ' separated by non-breaking spaces.
                    divLbl_PatientName.InnerHtml = name & "&nbsp;,&nbsp;  <span>" & gender & "</span>"
                End If
                ' The IP number is shown even when the patient lookup found no row.
                Me.divLbl_IpNo.InnerText = _Ipno
                If _Ipno.Length > 0 Then
                    _DtPatientBedInfo = _InPatientBLL.GetPatientBedInfoById(_Ipno, "")
                    If _DtPatientBedInfo.Rows.Count > 0 Then
                        ' The admission date from the bed record, formatted with seconds,
                        ' overrides the request value set above.
                        Me.divLbl_AdmitDate.InnerText = _GenFunctions.GetDateString(CDate(_DtPatientBedInfo.Rows(0).Item("Admission_Date")), "dd/MM/yyyy hh:mm:ss tt")
                        Dim NursingStation As String = CStr(_DtPatientBedInfo.Rows(0).Item("Nursing_Station"))
                        Me.divLbl_NursingStation.InnerText = NursingStation
                        bedno = CStr(_DtPatientBedInfo.Rows(0).Item("Bed_Number"))
                        Me.divLbl_BedNo.InnerText = bedno
                        ' The bed code travels to the browser as a data-bedcode attribute on the
                        ' bed label.
                        divLbl_BedNo.Attributes.Add("data-bedcode", CStr(_DtPatientBedInfo.Rows(0).Item("BedCode")))
                        RoomType = CStr(_DtPatientBedInfo.Rows(0).Item("Room_Type"))
                        divLbl_RoomType.InnerText = RoomType
                        ' The room description may be null; in that case the room label is
                        ' cleared.
                        If Not IsDBNull(_DtPatientBedInfo.Rows(0).Item("RMC_DESC")) Then

                            Dim DivRoom As String = CStr(_DtPatientBedInfo.Rows(0).Item("RMC_DESC"))
                            Div_Room.InnerText = DivRoom
                        Else
                            Div_Room.InnerText = ""
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            _GenFunctions.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub
    ''' <summary>
    ''' Builds the standard specimen table from the specimen catalogue and ticks the specimens
    ''' already saved for this request. It also resets the page mode and request code from the saved
    ''' rows, which matters when it is called again after a save.
    ''' </summary>
    Private Sub LoadSpecimens()
        Dim _MicroBiologyBLL As New MicroBiologyBLL
        Dim _dtSpecimens As New DataTable
        Dim LastTypeSpecimens As String = ""
        Dim strMicroBioSpecimen As New StringBuilder
        Dim _dtSaveMicrobiologySpecimens As New DataTable
        Dim _GenFunctions As New GenFunction
        Try
            ' Clearing first keeps a second call in the same request, such as after a save, from
            ' adding another table with the same IDs.
            plcMicroSpecimen.Controls.Clear()

            _dtSpecimens = _MicroBiologyBLL.GetMicroBiologySpecimens()
            If Request("IPNo") <> "" Then
                _dtSaveMicrobiologySpecimens = _MicroBiologyBLL.GetSpecimens(Request("PdCode"), Request("Pt_No"), Request("IPNo"), Request("prslno"), "")
            Else
                _dtSaveMicrobiologySpecimens = _MicroBiologyBLL.GetSpecimens(Request("PdCode"), Request("Pt_No"), Request("IPNo"), Request("prslno"), Request("VisitNo"))
            End If

            If _dtSaveMicrobiologySpecimens IsNot Nothing AndAlso _dtSaveMicrobiologySpecimens.Rows.Count > 0 Then
                Dim _drMicroBiospeci As DataRow = _dtSaveMicrobiologySpecimens.Rows(0)
                hidPageMode.Value = "E"
                hidPMNCode.Value = CType(_drMicroBiospeci.Item("PMN_CODE"), String)
            Else
                hidPageMode.Value = "N"
            End If

            Dim tableMicroSpecimen As New System.Web.UI.HtmlControls.HtmlTable
            ' With an empty catalogue nothing is added to the placeholder. SaveMicroBiologyRequest
            ' then cannot reach TableMain, so its catch logs the error and shows the failure
            ' warning.
            If _dtSpecimens IsNot Nothing AndAlso _dtSpecimens.Rows.Count > 0 Then
                'Main Table
                Dim tableMainRowMicro As New HtmlTableRow
                Dim tableMainCellMicroLeft As New HtmlTableCell
                Dim tableMainCellMicroRight As New HtmlTableCell
                ' TableMain and TabLeftSpecimen are the IDs the save looks up, so renaming either
                ' breaks the save.
                tableMicroSpecimen.ID = "TableMain"
                tableMainCellMicroLeft.Attributes.Add("style", "width:50%;vertical-align:top;")
                tableMainCellMicroRight.Attributes.Add("style", "width:50%;vertical-align:top;")

                ' The serial number counts runs of specimen types, not rows.
                Dim _slno As Integer = 1
                'Left table
                Dim tableBodyLeft As New System.Web.UI.HtmlControls.HtmlTable
                tableBodyLeft.ID = "TabLeftSpecimen"
                tableBodyLeft.Attributes.Add("width", "100%")
                tableBodyLeft.Attributes.Add("class", "TableData FS11")
                tableBodyLeft.Attributes.Add("cellpadding", "2")
                tableBodyLeft.Attributes.Add("cellspacing", "0")
                tableBodyLeft.Attributes.Add("style", "text-align:left;")
                'header row
                Dim tmpHtmlRowHeader As New HtmlTableRow
                ' The header row is the table's first child, so data rows follow at positions 1 to
                ' n. The save's loop bound depends on there being exactly this one extra row.
                tmpHtmlRowHeader.Attributes.Add("style", "background-color: rgb(224, 224, 224);height:20px !important;font-weight: bold;")

                Dim tmpHtmlSlNoTableCellHeader = New HtmlTableCell
                tmpHtmlSlNoTableCellHeader.InnerText = "Sl#"
                tmpHtmlSlNoTableCellHeader.Attributes.Add("style", "width:1%;")
                Dim tmpHtmlTableCellHeader = New HtmlTableCell
                tmpHtmlTableCellHeader.InnerText = "Description"
                tmpHtmlTableCellHeader.Attributes.Add("style", "width:60%;")
                Dim tmpHtmlCheckBoxCellHeader = New HtmlTableCell
                tmpHtmlCheckBoxCellHeader.InnerText = ""
                tmpHtmlCheckBoxCellHeader.Attributes.Add("style", "width:3%;")
                Dim tmpHtmlTextAreaCellHeader = New HtmlTableCell
                tmpHtmlTextAreaCellHeader.InnerText = "Remarks"
                tmpHtmlTextAreaCellHeader.Attributes.Add("style", "width:36%;")
                tmpHtmlRowHeader.Controls.Add(tmpHtmlSlNoTableCellHeader)
                tmpHtmlRowHeader.Controls.Add(tmpHtmlTableCellHeader)
                tmpHtmlRowHeader.Controls.Add(tmpHtmlCheckBoxCellHeader)
                tmpHtmlRowHeader.Controls.Add(tmpHtmlTextAreaCellHeader)
                tableBodyLeft.Controls.Add(tmpHtmlRowHeader)

                ' j is the row position and gives checkbox IDs chk0, chk1 and so on, which the
                ' save rebuilds from its loop index.
                Dim j As Integer = 0
                For Each drSpecimens As DataRow In _dtSpecimens.Rows
                    Dim tableRow = New HtmlTableRow
                    Dim tableCell1 = New HtmlTableCell
                    Dim tableCell2 = New HtmlTableCell
                    Dim tableCell3 = New HtmlTableCell
                    Dim tableCell4 = New HtmlTableCell
                    ' A number is shown only on the first row of each run of one type. Types A, A,
                    ' B give 1, blank, 2, and a type that reappears later after another type gets
                    ' a new number.
                    If LastTypeSpecimens <> drSpecimens("type") Then
                        tableCell1.InnerText = CType(_slno, String)
                        _slno = _slno + 1
                    Else
                        tableCell1.InnerText = ""
                    End If
                    If Not IsDBNull(drSpecimens("DESCRIPTION")) Then
                        tableCell2.InnerText = CType(drSpecimens("DESCRIPTION"), String)
                    Else
                        tableCell2.InnerText = ""
                    End If
                    tableCell2.Attributes.Add("style", "word-break: break-all;")
                    Dim chkSpecimens As New HtmlInputCheckBox
                    chkSpecimens.ID = "chk" & CType(j, String)
                    chkSpecimens.Attributes.Add("class", "clscheckbox")
                    tableCell3.Controls.Add(chkSpecimens)
                    ' The checkbox value holds the specimen number. The save parses it with CInt
                    ' and uses it to find the matching remarks box.
                    chkSpecimens.Value = drSpecimens("SLNO_SPECIMENS").ToString
                    Dim txtremarks As New HtmlTextArea
                    ' Remarks IDs use the specimen number, not the row position; specimen 7 gives
                    ' txtremarks7.
                    txtremarks.ID = "txtremarks" + drSpecimens("SLNO_SPECIMENS").ToString
                    txtremarks.Attributes.Add("class", "clstextarea")
                    txtremarks.Attributes("maxlength") = "2000"
                    ' A saved row for this specimen ticks the box, enables and fills its remarks,
                    ' and sets hdnsaved to "Y". Rows without a match end disabled, because a newly
                    ' created text area has no value yet.
                    If _dtSaveMicrobiologySpecimens IsNot Nothing AndAlso _dtSaveMicrobiologySpecimens.Rows.Count > 0 AndAlso _dtSaveMicrobiologySpecimens.Select(CStr("PMN_SLNO=" & drSpecimens("SLNO_SPECIMENS"))).Count > 0 Then
                        Dim rowDtSpecimens() As DataRow = _dtSaveMicrobiologySpecimens.Select(CStr("PMN_SLNO=" & drSpecimens("SLNO_SPECIMENS")))
                        chkSpecimens.Checked = True
                        hdnsaved.Value = "Y"
                        txtremarks.Disabled = False
                        If Not IsDBNull(rowDtSpecimens(0).Item("PMC_REMARKS")) Then
                            txtremarks.Value = CStr(rowDtSpecimens(0).Item("PMC_REMARKS"))
                        End If
                    ElseIf txtremarks.Value <> "" Then
                        txtremarks.Disabled = False
                    Else
                        txtremarks.Disabled = True
                    End If

                    tableCell4.Controls.Add(txtremarks)
                    tableRow.Controls.Add(tableCell1)
                    tableRow.Controls.Add(tableCell2)
                    tableRow.Controls.Add(tableCell3)
                    tableRow.Controls.Add(tableCell4)
                    ' This row's type is remembered for the numbering test on the next row.
                    LastTypeSpecimens = CStr(drSpecimens("type"))
                    tableBodyLeft.Controls.Add(tableRow)
                    j = j + 1
                Next
                ' Only the left cell goes into the main row, so TableMain has a single row that
                ' holds TabLeftSpecimen.
                tableMainCellMicroLeft.Controls.Add(tableBodyLeft)
                tableMainRowMicro.Controls.Add(tableMainCellMicroLeft)

                tableMicroSpecimen.Controls.Add(tableMainRowMicro)
                plcMicroSpecimen.Controls.Add(tableMicroSpecimen)
            End If
        Catch ex As Exception
            _GenFunctions.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try

    End Sub
    ''' <summary>
    ''' Registers a script with the ScriptManager so it runs after both full and partial postbacks.
    ''' With addScriptTag the script is wrapped in a jQuery document-ready handler; the final True
    ''' argument always adds the script tags.
    ''' </summary>
    Private Sub RunScript(ByVal Script As String, Optional ByVal addScriptTag As Boolean = False)
        If addScriptTag Then
            Script = "$(document).ready(function() {   " & Script & "});"
        End If
        ' The key joins the current second with a random number, so several calls in one request,
        ' such as a warning followed by Initializedatepicker, get different keys. A repeated type
        ' and key pair is registered only once.
        ScriptManager.RegisterClientScriptBlock(Me, Me.GetType(), DateTime.Now.ToString("yyyyMMddHHmmss") + CStr(Rnd(1500)), Script, True)
    End Sub
    ''' <summary>
    ''' Collects the ticked standard and special specimens with their remarks, builds the request
    ''' header, and saves both through MicroBiologyBLL. It depends on the controls rebuilt in
    ''' Page_Load and on the IDs their builders assign. Each early exit shows a warning and
    ''' registers the date picker again.
    ''' </summary>
    Private Sub SaveMicroBiologyRequest()
        Dim _objMicrobiologydto As New MicroBiologyDTO
        Dim _MicrobiologyBLL As New MicroBiologyBLL
        Dim _listMicrobiologyReq As New List(Of MicroBiologyDTO)
        Dim _GenFunctions As New GenFunction
        Try
            ' The request date comes from the hidden field; with no date nothing is saved.
            If (hidReqDate.Value = "") Then
                RunScript("ShowError('Warning','Request date cannot be empty')")
                RunScript("Initializedatepicker();")
                txtReqdate.Focus()
                Exit Sub
            End If
            Dim tableMain As New HtmlTable
            Dim tableTabLeftSpecimen As New HtmlTable
            ' FindControl returns the controls rebuilt in Page_Load, whose Checked and Value hold
            ' what the user posted.
            tableMain = CType(plcMicroSpecimen.FindControl("TableMain"), HtmlTable)
            tableTabLeftSpecimen = CType(tableMain.Controls(0).FindControl("TabLeftSpecimen"), HtmlTable)
            If (tableTabLeftSpecimen.Controls.Count > 0) Then
                ' TabLeftSpecimen holds one header row plus one row per specimen, so indices 0 to
                ' Count - 2 match chk0 to chk(n-1). For example, 5 specimens give 6 rows and i
                ' runs from 0 to 4.
                For i As Integer = 0 To tableTabLeftSpecimen.Controls.Count - 2
                    Dim chkBoxLeft As New HtmlInputCheckBox
                    chkBoxLeft = CType(tableTabLeftSpecimen.Controls(0).FindControl("chk" + CType(i, String)), HtmlInputCheckBox)
                    ' The value is the specimen number, which also names the remarks box; 7 finds
                    ' txtremarks7.
                    Dim sno As Integer = CInt(chkBoxLeft.Value.Trim())

                    If chkBoxLeft.Checked Then
                        Dim txtRemarks As New HtmlTextArea
                        txtRemarks = CType(tableTabLeftSpecimen.Controls(0).FindControl("txtremarks" + CType(sno, String)), HtmlTextArea)
                        ' Apostrophes in the remarks become spaces before they are stored.
                        Dim txtremarksValue As String = txtRemarks.Value.Replace("'", " ")   ' For Sql Injection Handling
                        _objMicrobiologydto = New MicroBiologyDTO
                        _objMicrobiologydto.SpecimenNo = sno
                        _objMicrobiologydto.Remarks = txtremarksValue
                        _listMicrobiologyReq.Add(_objMicrobiologydto)
                    End If
                Next
            End If

            ' This check passes with new selections or with hdnsaved set to "Y". Either way, the
            ' final save further down still needs at least one ticked specimen.
            If _listMicrobiologyReq.Count > 0 Or hdnsaved.Value = "Y" Then
            Else
                RunScript("ShowError('Warning','Select any specimen')")
                RunScript("Initializedatepicker();")
                Exit Sub
            End If

            Dim tabSpecial As New HtmlTable
            ' Special specimens are in tableSpecial, built by LoadSpecialSpecimens.
            tabSpecial = CType(plcSpecial.FindControl("tableSpecial"), HtmlTable)

            ' Starts at 1 to match the cellCount + 1 part of the special checkbox IDs.
            Dim iRowsIndexss As Integer = 1

            For Each lcRows As HtmlTableRow In tabSpecial.Rows
                Dim cellCount As Integer = lcRows.Cells.Count
                For i As Integer = 0 To cellCount - 1
                    Dim tdSpecial As New HtmlTableCell
                    Dim tabSpecialr As New HtmlTable
                    ' LoadSpecialSpecimens places every special specimen in the single inner table
                    ' Tab1 inside cell TdSpecial0, so this lookup always targets that table.
                    tdSpecial = CType(lcRows.Controls(0).FindControl("TdSpecial0"), HtmlTableCell)
                    tabSpecialr = CType(tdSpecial.Controls(0).FindControl("Tab1"), HtmlTable)
                    For k As Integer = 0 To tabSpecialr.Controls.Count - 1
                        Dim chkBoxLeft As New HtmlInputCheckBox
                        ' IDs are "chks" + row index + position, for example chks10, chks11 and so
                        ' on. Tab1 holds a header row plus the special rows, so the last k finds
                        ' no checkbox and the null check skips it.
                        chkBoxLeft = CType(tabSpecialr.Controls(0).FindControl("chks" + CType(iRowsIndexss, String) + CType(k, String)), HtmlInputCheckBox)
                        If Not chkBoxLeft Is Nothing Then
                            Dim sno As Integer = CInt(chkBoxLeft.Value.Trim())
                            If chkBoxLeft.Checked Then
                                Dim txtRemarks As New HtmlTextArea
                                ' Special remarks use the prefix txtremarksp with the specimen
                                ' number, which keeps them apart from the standard ones.
                                txtRemarks = CType(tabSpecialr.Controls(0).FindControl("txtremarksp" + CType(sno, String)), HtmlTextArea)
                                Dim txtremarksValue As String = txtRemarks.Value.Replace("'", " ")   ' For Sql Injection Handling
                                _objMicrobiologydto = New MicroBiologyDTO
                                _objMicrobiologydto.SpecimenNo = sno
                                _objMicrobiologydto.Remarks = txtremarksValue
                                _listMicrobiologyReq.Add(_objMicrobiologydto)
                            End If
                        End If
                    Next
                Next
                iRowsIndexss = iRowsIndexss + 1
            Next


            ' A fresh DTO carries the request header, while the per-specimen DTOs stay in the
            ' list.
            _objMicrobiologydto = New MicroBiologyDTO
            _objMicrobiologydto.ClinicalNotes = Me.txtClinicalNotes.Value.Replace("'", " ")
            _objMicrobiologydto.AntiBioticUsed = Me.txtAntibioused.Value.Replace("'", " ")
            _objMicrobiologydto.ReqType = rbtnlReqType.SelectedValue

            ' An IP number makes this an inpatient request keyed by IP number; otherwise it is an
            ' outpatient request keyed by VisitNo.
            If Request("IPNo") <> "" Then
                _objMicrobiologydto.OPIP = "IP"
                _objMicrobiologydto.IpNo = Request("IPNo").ToString().Trim()
            Else
                _objMicrobiologydto.OPIP = "OP"
                _objMicrobiologydto.VscSlno = Request("VisitNo")
            End If

            _objMicrobiologydto.Docode = Request("DoCode")
            _objMicrobiologydto.pdcode = Request("PdCode")
            _objMicrobiologydto.PatientNo = Request("Pt_no")
            ' A missing or empty PRSlno is sent as an empty string.
            If Request("PRSlno") <> "" Then
                _objMicrobiologydto.PRSLno = Request("PRSlno")
            Else
                _objMicrobiologydto.PRSLno = ""
            End If
            If hidReqDate.Value <> "" Then
                ' Parsed with the same pattern LoadMicroBiorequest uses to write it.
                _GenFunctions.ConvertToDate(hidReqDate.Value, _objMicrobiologydto.Reqdate, "dd/MM/yyyy hh:mm tt")
            Else
                _objMicrobiologydto.Reqdate = Nothing
            End If

            ' Only edit mode sends the request code and the saved entry and visit dates; new mode
            ' sends none of them.
            If hidPageMode.Value = "N" Then
                _objMicrobiologydto.PageMode = "N"
            Else
                _objMicrobiologydto.PageMode = "E"
                _objMicrobiologydto.PMNCode = CInt(hidPMNCode.Value)
                If hidEntrydate.Value <> "" Then
                    _GenFunctions.ConvertToDate(hidEntrydate.Value, _objMicrobiologydto.EntryDate, "dd/MM/yyyy hh:mm:ss tt")
                End If
                If hidvisitDate.Value <> "" Then
                    _GenFunctions.ConvertToDate(hidvisitDate.Value, _objMicrobiologydto.VisitDate, "dd/MM/yyyy hh:mm:ss tt")
                End If
            End If
            ' Saving needs at least one ticked specimen, even when the earlier check passed on
            ' hdnsaved alone.
            If _listMicrobiologyReq.Count > 0 Then
                If _MicrobiologyBLL.SaveMicroBiorequest(_listMicrobiologyReq, _objMicrobiologydto) Then
                    If hidPageMode.Value = "N" Then
                        RunScript("ShowError('Info','Data saved successfully')")
                        ' After the first save the page switches to edit mode; LoadSpecimens below
                        ' then resets the mode and code from the stored rows.
                        hidPageMode.Value = "E"
                    Else
                        RunScript("ShowError('Info','Data saved successfully')")
                    End If
                    ' The tables are rebuilt from the stored data so the page shows what was
                    ' saved.
                    LoadSpecimens()
                    LoadSpecialSpecimens()
                    RunScript("Initializedatepicker();")

                Else
                    RunScript("ShowError('Warning','Failed to save request')")
                    RunScript("Initializedatepicker();")
                End If
            Else
                RunScript("ShowError('Warning','Select any specimen')")
                RunScript("Initializedatepicker();")
                Exit Sub
            End If

        Catch ex As Exception
            ' Any exception, including a control that FindControl did not return, is logged and
            ' shown as a failed save.
            _GenFunctions.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            RunScript("ShowError('Warning','Failed to save request')")
        End Try
    End Sub

    ''' <summary>
    ''' Builds the special specimen table: an outer tableSpecial with one row whose cell TdSpecial0
    ''' holds the inner table Tab1, with a type label on the first row of each type. As in
    ''' LoadSpecimens, specimens already saved for this request are ticked and their remarks filled.
    ''' </summary>
    Public Sub LoadSpecialSpecimens()
        Dim _MicroBiologyBLL As New MicroBiologyBLL
        Dim _dtSpecialSpecimens As New DataTable
        Dim LastTypeSpecimens As String = ""
        Dim _dtSaveMicrobiologySpecimens As DataTable
        Dim _GenFunctions As GenFunction
        Try
            ' Cleared first so rebuilding after a save does not duplicate IDs.
            plcSpecial.Controls.Clear()
            Dim tabSpecial As New HtmlTable
            ' tableSpecial is the ID SaveMicroBiologyRequest looks up.
            tabSpecial.ID = "tableSpecial"
            tabSpecial.Attributes.Add("style", "width:100%;")
            tabSpecial.Attributes.Add("cellpadding", "2")
            tabSpecial.Attributes.Add("cellspacing", "0")
            Dim trSpecial As HtmlTableRow
            trSpecial = New HtmlTableRow
            Dim tdSpeciallist As HtmlTableCell
            tdSpeciallist = New HtmlTableCell
            _dtSaveMicrobiologySpecimens = New DataTable
            _GenFunctions = New GenFunction
            If Request("IPNo") <> "" Then
                _dtSaveMicrobiologySpecimens = _MicroBiologyBLL.GetSpecimens(Request("PdCode"), Request("Pt_No"), Request("IPNo"), Request("prslno"), "")

            Else
                _dtSaveMicrobiologySpecimens = _MicroBiologyBLL.GetSpecimens(Request("PdCode"), Request("Pt_No"), Request("IPNo"), Request("prslno"), Request("VisitNo"))
            End If
            ' With no special specimens, tableSpecial is still added but has no rows, so the save
            ' loop finds nothing to collect.
            _dtSpecialSpecimens = _MicroBiologyBLL.GetMicroBiologySpecialSpecimens()
            If _dtSpecialSpecimens IsNot Nothing AndAlso _dtSpecialSpecimens.Rows.Count > 0 Then
                ' cellCount never changes here, so every special checkbox ID starts with "chks1".
                Dim cellCount As Integer = 0
                Dim tableSpecial As New HtmlTable
                Dim tableHeaderRow As HtmlTableRow = New HtmlTableRow
                tableHeaderRow.Attributes.Add("style", "background-color: rgb(224, 224, 224);height:20px !important;")
                Dim tableHeaderCell3 As HtmlTableCell = New HtmlTableCell
                Dim tableHeaderCell1 As HtmlTableCell = New HtmlTableCell
                tableHeaderCell1.InnerText = "Description"
                Dim tableHeaderCell2 As HtmlTableCell = New HtmlTableCell
                tableHeaderCell2.InnerText = ""
                Dim tableHeaderCell4 As HtmlTableCell = New HtmlTableCell
                tableHeaderCell4.InnerText = "Remarks"

                ' Header columns are a blank type column, Description, a blank checkbox column,
                ' then Remarks.
                tableHeaderRow.Controls.Add(tableHeaderCell3)
                tableHeaderRow.Controls.Add(tableHeaderCell1)
                tableHeaderRow.Controls.Add(tableHeaderCell2)
                tableHeaderRow.Controls.Add(tableHeaderCell4)
                tableSpecial.Controls.Add(tableHeaderRow)
                trSpecial = New HtmlTableRow
                ' iRowsIndex is the position among the special rows and ends each checkbox ID; the
                ' third special row gets chks12.
                Dim iRowsIndex As Integer = 0
                For Each drSpecialSpecimens As DataRow In _dtSpecialSpecimens.Rows
                    Dim tableRow = New HtmlTableRow
                    Dim tableCell3 = New HtmlTableCell
                    tableCell3.Attributes.Add("style", "width:24%;")
                    Dim tableCell1 = New HtmlTableCell
                    tableCell1.Attributes.Add("style", "width:37%;word-break:break-all;")
                    Dim tableCell4 = New HtmlTableCell
                    Dim tableCell2 = New HtmlTableCell
                    ' The type name, upper-cased, labels only the first row of each run of one
                    ' type.
                    If LastTypeSpecimens <> drSpecialSpecimens("type") Then
                        tableCell3.InnerText = drSpecialSpecimens("type").ToString.ToUpper
                        tableCell3.Attributes.Add("class", "SubText")
                        tableCell3.Attributes.Add("style", "height:16px;color:white;")
                    Else
                        tableCell3.InnerText = ""
                    End If
                    If Not IsDBNull(drSpecialSpecimens("DESCRIPTION")) Then
                        tableCell1.InnerText = CType(drSpecialSpecimens("DESCRIPTION"), String)
                    Else
                        tableCell1.InnerText = ""
                    End If
                    Dim chkSpecial As New HtmlInputCheckBox
                    ' The ID is "chks" + (cellCount + 1) + row position, which the save rebuilds
                    ' the same way.
                    chkSpecial.ID = "chks" + CType(cellCount + 1, String) + CType(iRowsIndex, String)
                    chkSpecial.Value = drSpecialSpecimens("SLNO_SPECIAL").ToString
                    chkSpecial.Attributes.Add("class", "clscheckbox")
                    tableCell2.Controls.Add(chkSpecial)
                    Dim txtremarks As New HtmlTextArea
                    ' The remarks ID uses the specimen number with the txtremarksp prefix;
                    ' specimen 4 gives txtremarksp4.
                    txtremarks.ID = "txtremarksp" + drSpecialSpecimens("SLNO_SPECIAL").ToString
                    txtremarks.Attributes.Add("class", "clstextarea")
                    txtremarks.Attributes("maxlength") = "2000"
                    ' For a saved specimen the box is ticked and its remarks enabled and filled.
                    ' Unlike LoadSpecimens, this does not set hdnsaved.
                    If _dtSaveMicrobiologySpecimens IsNot Nothing AndAlso _dtSaveMicrobiologySpecimens.Rows.Count > 0 AndAlso _dtSaveMicrobiologySpecimens.Select(CStr("PMN_SLNO=" & drSpecialSpecimens("SLNO_SPECIAL"))).Count > 0 Then
                        Dim rowDtSpecimens() As DataRow = _dtSaveMicrobiologySpecimens.Select(CStr("PMN_SLNO=" & drSpecialSpecimens("SLNO_SPECIAL")))
                        chkSpecial.Checked = True
                        txtremarks.Disabled = False
                        If Not IsDBNull(rowDtSpecimens(0).Item("PMC_REMARKS")) Then
                            txtremarks.Value = CStr(rowDtSpecimens(0).Item("PMC_REMARKS"))
                        End If
                    ElseIf txtremarks.Value <> "" Then
                        txtremarks.Disabled = False
                    Else
                        txtremarks.Disabled = True
                    End If
                    tableCell4.Controls.Add(txtremarks)
                    tableRow.Controls.Add(tableCell3)
                    tableRow.Controls.Add(tableCell1)
                    tableRow.Controls.Add(tableCell2)
                    tableRow.Controls.Add(tableCell4)


                    ' On each type change the same inner table and cell are attached again, so all
                    ' types end up in one Tab1 inside TdSpecial0.
                    If LastTypeSpecimens <> drSpecialSpecimens("type") Then
                        tableSpecial.ID = "Tab1"
                        tableSpecial.Attributes.Add("style", "width:100%;")
                        tableSpecial.Attributes.Add("class", "TableData FS11")
                        tdSpeciallist.ID = "TdSpecial" + CType(cellCount, String)
                        tdSpeciallist.Controls.Add(tableSpecial)
                        trSpecial.Controls.Add(tdSpeciallist)
                    End If

                    ' This row's type is remembered for the label test on the next row.
                    LastTypeSpecimens = CStr(drSpecialSpecimens("type"))
                    tableSpecial.Controls.Add(tableRow)
                    iRowsIndex = iRowsIndex + 1
                Next
                tabSpecial.Controls.Add(trSpecial)
            End If
            ' The outer table is added even when it is empty.
            plcSpecial.Controls.Add(tabSpecial)
        Catch ex As Exception
            ' A new GenFunction is created here because the failure may have happened before the
            ' one in the try block was assigned.
            _GenFunctions = New GenFunction
            _GenFunctions.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Runs after Page_Load has rebuilt the specimen tables, so the posted ticks and remarks are
    ''' available.
    ''' </summary>
    Protected Sub btSave_Click(sender As Object, e As EventArgs) Handles btSave.Click
        SaveMicroBiologyRequest()
    End Sub
    ''' <summary>
    ''' Builds jQuery for the divMessage element. An empty message clears and hides it; otherwise
    ''' the text is shown and, with bAutoHide, fades out after 6000 ms.
    ''' </summary>
    Private Sub ShowMessage(ByVal sMessage As String, Optional ByVal bAutoHide As Boolean = True)
        Dim _GenFunctions As New GenFunction
        Dim sScript As String
        If sMessage = "" Then
            sScript = "$('#divMessage').html('').hide();"
        Else
            sScript = "$('#divMessage').html('" & sMessage & "');" & _
                "$('#divMessage').show();"
            If bAutoHide Then
                sScript = sScript & "$('#divMessage').delay(6000).fadeOut('slow');"
            End If
        End If
        ' The script goes through GenFunction's RunScript, not this page's own RunScript.
        _GenFunctions.RunScript(Me, sScript, False)
    End Sub

End Class
