<%@ Page AutoEventWireup="false" Inherits="Dialysis_DialysisSchedule" %>
<!DOCTYPE html>
<html>
<head>
    <title>Dialysis Schedule</title>
    <script src="jquery.min.js"></script>
    <script src="jquery-ui.min.js"></script>
    <script>
        function ShowError(title, message) { $('#divMessage').text(title + ': ' + message); }
        function ShowSuccess() { $('#divMessage').text('Schedule saved'); }
        // The page opens in a dialog of another page; that page shows the new schedule once reloaded.
        function refreshParent() { if (window.parent !== window) window.parent.location.reload(); }
        function closeDialog() { window.parent.$('#CallingChildpagediv').dialog('close'); }
        // A session counts as picked only when its text is one of the list's.
        function pickSession(text) {
            var picked = $('#lstSession option').filter(function () { return this.value === text.value; });
            $('#hidSession').val(picked.length ? picked.data('code') : '');
        }
        function checkAndSave() {
            PageMethods.CheckDialysisSchedule({ Pt_No: $('#hidPatNo').val(), Type: $('#cmbSchType').val(), selDate: $('#txtSDate').val() }, function (result) {
                if (result && result.Count > 0 && !confirm('This patient already has dialysis scheduled. Save another schedule?')) return;
                $('#btSave').click();
            });
        }
    </script>
</head>
<body>
<form id="form1" runat="server">
    <asp:ScriptManager ID="ScriptManager1" runat="server" EnablePageMethods="true" />
    <div id="divMessage"></div>
    <table>
        <tr><td>Patient No</td><td><span id="txtPatrientId" runat="server"></span></td><td>Name</td><td><span id="lblName" runat="server"></span></td></tr>
        <tr><td>Age / Gender</td><td><span id="lblGenderAge" runat="server"></span></td><td>Consultant</td><td><span id="lblConsultDoctor" runat="server"></span></td></tr>
        <tr><td>Prescription Date</td><td><span id="lblPrescriptionDate" runat="server"></span></td><td>Start Date</td><td><span id="lblStartDate" runat="server"></span></td></tr>
        <tr><td>Frequency</td><td><span id="lblFrequency" runat="server"></span></td><td>Dry Weight</td><td><span id="lblDryWeight" runat="server"></span></td></tr>
        <tr><td>Dialysate Type</td><td><span id="lblDialysateType" runat="server"></span></td><td>Duration</td><td><span id="lblDuration" runat="server"></span></td></tr>
        <tr><td>Heparin Model</td><td><span id="lblHeparinModel" runat="server"></span></td><td>Anticoagulant</td><td><span id="lblAntiCoag" runat="server"></span></td></tr>
        <tr><td>Anticoagulant Type</td><td><span id="lblCoagType" runat="server"></span></td><td>Dosage</td><td><span id="lblDosage" runat="server"></span></td></tr>
        <tr><td>Infusion</td><td><span id="lblInfusion" runat="server"></span></td><td>Blood Flow Rate</td><td><span id="lblBFRate" runat="server"></span></td></tr>
        <tr><td>Dialysate Flow Rate</td><td><span id="lblDFRate" runat="server"></span></td></tr>
    </table>
    <asp:UpdatePanel ID="updPanel1" runat="server">
        <ContentTemplate>
            Start Date <input type="text" id="txtSDate" runat="server" placeholder="dd/MM/yyyy" />
            End Date <input type="text" id="txtEDate" runat="server" placeholder="dd/MM/yyyy" />
            Session <input type="text" id="txtSession" runat="server" list="lstSession" oninput="pickSession(this)" />
            <input type="hidden" id="hidSession" runat="server" />
            <datalist id="lstSession">
                <option value="Morning" data-code="S1"></option>
                <option value="Afternoon" data-code="S2"></option>
                <option value="Night" data-code="S3"></option>
            </datalist>
            <br />
            Schedule Type
            <select id="cmbSchType" runat="server">
                <option value="D">Daily</option>
                <option value="W">Weekly</option>
                <option value="M">Every N days</option>
                <option value="O">One time</option>
            </select>
            <input type="checkbox" id="chkWDay01" runat="server" />Sun
            <input type="checkbox" id="chkWDay02" runat="server" />Mon
            <input type="checkbox" id="chkWDay03" runat="server" />Tue
            <input type="checkbox" id="chkWDay04" runat="server" />Wed
            <input type="checkbox" id="chkWDay05" runat="server" />Thu
            <input type="checkbox" id="chkWDay06" runat="server" />Fri
            <input type="checkbox" id="chkWDay07" runat="server" />Sat
            Interval Days <input type="text" id="txtIntervalDays" runat="server" />
            Times a Day <input type="text" id="txtNooftimes" runat="server" />
            <button type="button" id="btnGenerateSchedle" runat="server" onserverclick="btnGenerateSchedle_onserverclick">Generate Schedule</button>
            <div id="divScheduleLeft" runat="server">
                <asp:GridView ID="gvSchedule" runat="server" AllowPaging="true" AutoGenerateColumns="false">
                    <Columns>
                        <asp:TemplateField HeaderText="Sl.No"><ItemTemplate><%# Container.DataItemIndex + 1 %></ItemTemplate></asp:TemplateField>
                        <asp:BoundField DataField="scheduledate" HeaderText="Schedule Date" />
                        <asp:TemplateField HeaderText="Session">
                            <ItemTemplate>
                                <input type="text" id="txtSchSession" runat="server" readonly="readonly" />
                                <input type="hidden" id="hidSchSessionCode" runat="server" />
                            </ItemTemplate>
                        </asp:TemplateField>
                        <asp:TemplateField HeaderText="Remarks"><ItemTemplate><input type="text" id="txtRemarks" runat="server" value='<%# Eval("remarks") %>' /></ItemTemplate></asp:TemplateField>
                    </Columns>
                </asp:GridView>
            </div>
            <div id="divSendSms" runat="server"><input type="checkbox" id="chkSendSms" runat="server" />Send SMS reminder</div>
            <input type="submit" id="btSave" runat="server" value="Save" style="display:none" />
            <input type="button" id="btnSave" runat="server" value="Save" onclick="checkAndSave()" />
            <input type="button" id="btClose" runat="server" value="Close" onclick="closeDialog()" />
            <input type="hidden" id="hidvisitdate" runat="server" />
            <input type="hidden" id="hidPatNo" runat="server" />
            <input type="hidden" id="hiddoccode" runat="server" />
            <input type="hidden" id="hidstartdate" runat="server" />
            <input type="hidden" id="hdnSmsParam" runat="server" />
        </ContentTemplate>
    </asp:UpdatePanel>
    <asp:UpdateProgress ID="divLoadMessage" runat="server" AssociatedUpdatePanelID="updPanel1">
        <ProgressTemplate>Loading...</ProgressTemplate>
    </asp:UpdateProgress>
</form>
</body>
</html>
