<%@ Page Inherits="NS_MicroBiologyRequest" AutoEventWireup="false" %>
<!DOCTYPE html>
<html>
<head>
    <title>Microbiology Request</title>
    <style>
        body { font-family: Arial, sans-serif; font-size: 13px; }
        #divMessage { display: none; padding: 6px; margin: 6px 0; border: 1px solid #999; }
        #divMessage.Warning { background: #fde8e8; }
        #divMessage.Info { background: #e8f4fd; }
        .SubText { background: #607d8b; }
        .clstextarea { width: 95%; }
        label { font-weight: bold; }
    </style>
    <script>
        function whenReady(action) {
            if (document.readyState == 'loading') document.addEventListener('DOMContentLoaded', action); else action();
        }
        // Shows a message of the page: type is Info or Warning
        function ShowError(type, message) {
            whenReady(function () {
                var divMessage = document.getElementById('divMessage');
                divMessage.className = type;
                divMessage.textContent = message;
                divMessage.style.display = 'block';
            });
        }
        // The request date typed in txtReqdate (dd/MM/yyyy hh:mm tt) goes to hidReqDate, from which the page reads it
        function Initializedatepicker() {
            whenReady(function () {
                var txtReqdate = document.getElementById('txtReqdate');
                txtReqdate.oninput = txtReqdate.onchange = function () { document.getElementById('hidReqDate').value = txtReqdate.value; };
            });
        }
        // A ticked specimen enables the remarks in its row, an unticked one disables them
        document.addEventListener('change', function (e) {
            if (e.target.className != 'clscheckbox') return;
            var remarks = e.target.parentNode.parentNode.querySelector('.clstextarea');
            if (remarks) remarks.disabled = !e.target.checked;
        });
    </script>
</head>
<body>
<form id="formMicroBioRequest" runat="server">
    <asp:ScriptManager ID="ScriptManager1" runat="server" />
    <asp:UpdateProgress ID="divLoadMessage" runat="server"><ProgressTemplate>Please wait...</ProgressTemplate></asp:UpdateProgress>
    <h2><span id="lblTitle" runat="server">Microbiology Request</span></h2>
    <div id="divMessage"></div>
    <input type="hidden" id="hdnsaved" runat="server" />
    <div id="PatinetInfoLeftContainer" runat="server">
        <label>Patient:</label> <span id="divLbl_PatientName" runat="server"></span>
        <label>Patient No:</label> <span id="divLbl_pId" runat="server"></span>
        <label>IP No:</label> <span id="divLbl_IpNo" runat="server"></span>
        <label>Admitted:</label> <span id="divLbl_AdmitDate" runat="server"></span>
    </div>
    <div id="PatinetInfoRightContainer" runat="server">
        <label>Nursing station:</label> <span id="divLbl_NursingStation" runat="server"></span>
        <label>Bed:</label> <span id="divLbl_BedNo" runat="server"></span>
        <label>Room type:</label> <span id="divLbl_RoomType" runat="server"></span>
        <label>Room:</label> <span id="Div_Room" runat="server"></span>
    </div>
    <asp:UpdatePanel ID="UpdatePanel1" runat="server"><ContentTemplate>
        <p>
            <label>Request date (dd/MM/yyyy hh:mm AM/PM):</label>
            <input type="text" id="txtReqdate" runat="server" />
            <input type="hidden" id="hidReqDate" runat="server" />
            <asp:RadioButtonList ID="rbtnlReqType" runat="server" RepeatDirection="Horizontal">
                <asp:ListItem Value="R" Text="Routine" Selected="True" />
                <asp:ListItem Value="U" Text="Urgent" />
            </asp:RadioButtonList>
        </p>
        <h3>Specimens</h3>
        <asp:PlaceHolder ID="plcMicroSpecimen" runat="server" />
        <p><label>Clinical notes:</label><br /><textarea id="txtClinicalNotes" runat="server" rows="4" cols="80"></textarea></p>
        <p><label>Antibiotics used:</label><br /><textarea id="txtAntibioused" runat="server" rows="2" cols="80"></textarea></p>
        <input type="hidden" id="hidPageMode" runat="server" />
        <input type="hidden" id="hidPMNCode" runat="server" />
        <input type="hidden" id="hidEntrydate" runat="server" />
        <input type="hidden" id="hidvisitDate" runat="server" />
    </ContentTemplate></asp:UpdatePanel>
    <asp:UpdatePanel ID="UpdatePanel2" runat="server"><ContentTemplate>
        <h3>Special specimens</h3>
        <asp:PlaceHolder ID="plcSpecial" runat="server" />
    </ContentTemplate></asp:UpdatePanel>
    <asp:UpdatePanel ID="updatepanelButtons" runat="server"><ContentTemplate>
        <asp:Button ID="btSave" runat="server" Text="Save" />
    </ContentTemplate></asp:UpdatePanel>
</form>
</body>
</html>
