<%@ Page Language="C#" AutoEventWireup="false" Inherits="RadiologyAppointmentPage" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>New Appointment</title>
    <script src="../node_modules/jquery/dist/jquery.min.js"></script>
    <style>
        body { font-family: sans-serif; font-size: 14px; }
        .box { border: 1px solid #ccc; padding: 8px; margin-bottom: 8px; }
        .box label { display: inline-block; min-width: 110px; }
        .msg { padding: 6px; border: 1px solid #999; margin-bottom: 8px; }
        .Warning, .Error { background: #fde2e2; } .Info { background: #e2f5e2; }
        #divPatientMessage { border: 2px solid #c60; padding: 8px; background: #fff6e6; }
    </style>
    <script>
        // kind is Info, Warning or Error.
        function ShowError(kind, text) {
            $(function () { $('#divMessage').attr('class', 'msg ' + kind).text(text).show(); });
        }
        // Fills the three age boxes from a dd/MM/yyyy date of birth.
        function SetAge(dob) {
            var p = /^(\d{2})\/(\d{2})\/(\d{4})$/.exec($.trim(dob));
            if (!p) return;
            var today = new Date(); today.setHours(0, 0, 0, 0);
            var months = (today.getFullYear() - p[3]) * 12 + today.getMonth() - (p[2] - 1);
            if (today.getDate() < p[1]) months--;
            var since = new Date(p[3], p[2] - 1 + months, p[1]);
            $('#txtAgeYears').val(Math.floor(months / 12));
            $('#txtAgeMonths').val(months % 12);
            $('#txtAgeDays').val(Math.round((today - since) / 86400000));
        }
        // The referral lists can be chosen only while the reference box is checked.
        function ChangeDisable($chk) {
            $('#cmbRefDoctor, #cmbRefHospital').prop('disabled', !$chk.is(':checked'));
        }
        function showreftxt() {
            $('#refLists').toggle($('#chkreference').is(':checked'));
        }
        $(function () { ChangeDisable($('#chkreference')); showreftxt(); });
        $(document).on('change', '#chkreference', function () { ChangeDisable($(this)); showreftxt(); });
        $(document).on('change', '#txtDOB', function () { SetAge(this.value); });
        $(document).on('click', '#grdPatients > tbody > tr:not(.pager)', function () {
            var id = $.trim($(this).children('td').first().text());
            if (id) { $('#hdnPatientId').val(id); $('#btnRowClick').click(); }
        });
    </script>
</head>
<body>
    <form id="NewAppointment" runat="server">
        <asp:ScriptManager ID="ScriptManager2" runat="server" />
        <div id="divMessage" class="msg" style="display: none"></div>
        <div id="divPatientMessage" style="display: none">
            <div id="divPMessage"></div>
            <button type="button" id="btnMsgOK" onclick="$('#divPatientMessage').hide()">OK</button>
            <button type="button" id="btnMsgClose" onclick="$('#divPatientMessage').hide()">Close</button>
        </div>
        <asp:UpdateProgress ID="divLoadMessage" runat="server">
            <ProgressTemplate>Loading...</ProgressTemplate>
        </asp:UpdateProgress>

        <asp:UpdatePanel ID="UpdatePanel2" runat="server">
            <ContentTemplate>
                <div class="box">
                    <label>Machine</label><span id="lblMachineName" runat="server"></span>
                    (<span id="lblMachineType" runat="server"></span>) <span id="lblAE" runat="server"></span>
                    <input type="hidden" id="hdnMachineCode" runat="server" />
                    <input type="hidden" id="hdnEqTypeCode" runat="server" /><br />
                    <label>Date</label><span id="lblAppDate" runat="server"></span><br />
                    <label id="lblAppStartTimeCaption" runat="server">Start time</label><span id="lblAppStartTime" runat="server"></span><br />
                    <label id="lblAppEndTimeCaption" runat="server">End time</label><asp:DropDownList ID="cmbSlotTimeTo" runat="server" AutoPostBack="true" /><br />
                    <label id="lblStotDurCaption" runat="server">Duration</label><span id="lblAppDuration" runat="server"></span><br />
                    <label>Doctor</label><asp:DropDownList ID="cmbDoctor" runat="server" /><br />
                    <label>Procedure</label><asp:DropDownList ID="cmbProcedure" runat="server" />
                </div>
            </ContentTemplate>
        </asp:UpdatePanel>

        <asp:UpdatePanel ID="UpdatePanel1" runat="server">
            <ContentTemplate>
                <input type="hidden" id="hdnPatientId" runat="server" />
                <input type="hidden" id="hidmonthage" runat="server" />
                <input type="hidden" id="hiddayage" runat="server" />
                <input type="hidden" id="hidyearage" runat="server" />
                <input type="hidden" id="hiddob" runat="server" />
                <input type="hidden" id="hidSex" runat="server" />
                <input type="hidden" id="hidoldtotime" runat="server" />
                <input type="hidden" id="hidPriority" runat="server" />
                <input type="hidden" id="txtPatientId" runat="server" />
                <input type="hidden" id="txtArrived" runat="server" />
                <input type="hidden" id="hdnMode" runat="server" />
                <asp:Button ID="btnRowClick" runat="server" Text="Pick" Style="display: none" />
                <div id="AppSearch" runat="server" class="box">
                    <label>Patient ID</label><input type="text" id="txtSearchPatientID" runat="server" />
                    <label>Mobile</label><input type="text" id="txtSearchMobile" runat="server" /><br />
                    <label>Name</label><input type="text" id="txtSearchFullName" runat="server" />
                    <label>Gender</label><input type="text" id="txtSearchGender" runat="server" /><br />
                    <label>Date of birth</label><input type="text" id="txtSearchDOB" runat="server" placeholder="dd/MM/yyyy" />
                    <label>Email</label><input type="text" id="txtSearchEmail" runat="server" /><br />
                    <label>Nationality</label><input type="text" id="txtSearchNationality" runat="server" />
                    <button type="button" id="btnSearch" runat="server">Search</button>
                    <button type="button" id="btnClear" runat="server">Clear</button>
                </div>
                <div id="SearchListDiv" runat="server" class="box" style="display: none">
                    <asp:GridView ID="grdPatients" runat="server" AllowPaging="true" PageSize="10" PagerStyle-CssClass="pager" />
                </div>
                <div id="AppContentDiv" runat="server" class="box">
                    <span id="lblPatientID" runat="server" visible="false"></span>
                    <span id="lblPatientType" runat="server"></span><br />
                    <label>Title</label><asp:DropDownList ID="cmbSalutation" runat="server" /><br />
                    <label>Name</label><input type="text" id="txtFirstName" runat="server" /><br />
                    <label>Gender</label><asp:DropDownList ID="DdlGender" runat="server">
                        <asp:ListItem Value="M">Male</asp:ListItem>
                        <asp:ListItem Value="F">Female</asp:ListItem>
                        <asp:ListItem Value="O">Other</asp:ListItem>
                    </asp:DropDownList><br />
                    <label>Date of birth</label><input type="text" id="txtDOB" runat="server" placeholder="dd/MM/yyyy" />
                    Age <input type="text" id="txtAgeYears" runat="server" size="3" /> years
                    <input type="text" id="txtAgeMonths" runat="server" size="2" /> months
                    <input type="text" id="txtAgeDays" runat="server" size="2" /> days<br />
                    <label>Mobile</label><input type="text" id="txtMobile" runat="server" /><br />
                    <label>Email</label><input type="text" id="txtEmail" runat="server" /><br />
                    <label>Address</label><textarea id="txtAddress" runat="server" rows="2"></textarea><br />
                    <label>Remarks</label><textarea id="txtRemarks" runat="server" rows="2"></textarea><br />
                    <label>Referred</label><input type="checkbox" id="chkreference" runat="server" />
                    <span id="refLists">
                        Doctor <asp:DropDownList ID="cmbRefDoctor" runat="server" />
                        Hospital <asp:DropDownList ID="cmbRefHospital" runat="server" />
                    </span><br />
                    <label>Confirmed</label><input type="checkbox" id="chkConfirm" runat="server" />
                    <textarea id="txtconfirmationremarks" runat="server" rows="1"></textarea>
                    <table>
                        <tr id="trchargesid" runat="server">
                            <td>Oral charges</td>
                            <td><input type="text" id="txtoralcharges" runat="server" /></td>
                            <td>IV charges</td>
                            <td><input type="text" id="txtivcharge" runat="server" /></td>
                        </tr>
                    </table>
                    <button type="button" id="btnSaveAppointment" runat="server">Save</button>
                </div>
            </ContentTemplate>
        </asp:UpdatePanel>

        <asp:UpdatePanel ID="UpdatePanel3" runat="server">
            <ContentTemplate>
                <div id="AppRightDiv" runat="server">
                    <div id="AppHistoryDiv" runat="server" class="box">
                        <b>Appointment history</b>
                        <asp:GridView ID="AppHistoryGrid" runat="server" />
                    </div>
                </div>
            </ContentTemplate>
        </asp:UpdatePanel>
    </form>
</body>
</html>
