<%@ Page AutoEventWireup="false" Inherits="form_SMS_frmScheduleDtl" %>
<!DOCTYPE html>
<html>
<head>
    <title>SMS Schedule</title>
    <script type="text/javascript">
        function showLength(value) {
            document.getElementById('lblCharLength').innerHTML = value.length + ' characters.';
        }
        function popWin() {
            window.open('frmAddressBook.aspx', '_blank', 'menubar=0,toolbar=0,scrollbars=1,resizable=0,width=750,height=660');
            return false;
        }
    </script>
</head>
<body>
<form id="form1" runat="server">
    <h2><asp:Label ID="Label12" runat="server" Text="SMS Schedule" /></h2>
    <asp:ScriptManager ID="ScriptManager1" runat="server" />
    <table>
    <tr><td colspan="2">
    <asp:UpdatePanel ID="UpdatePanel1" runat="server"><ContentTemplate>
        <asp:Label ID="Label1" runat="server" Text="Schedule Name:" />
        <asp:TextBox ID="txtScheduleName" runat="server" MaxLength="100" />
    </ContentTemplate></asp:UpdatePanel>
    <asp:UpdatePanel ID="UpdatePanel2" runat="server"><ContentTemplate>
        <asp:HiddenField ID="HiddenField1" runat="server" />
        <asp:HiddenField ID="HiddenField2" runat="server" />
        <asp:HiddenField ID="hddIfFoundSchDteTime" runat="server" />
        <asp:Label ID="Label2" runat="server" Text="Type:" />
        <asp:RadioButtonList ID="RadType" runat="server" RepeatDirection="Horizontal">
            <asp:ListItem Value="0" Text="Normal" Selected="True" />
            <asp:ListItem Value="1" Text="Flash" Enabled="False" />
        </asp:RadioButtonList>
    </ContentTemplate></asp:UpdatePanel>
    <asp:UpdatePanel ID="UpdatePanel3" runat="server"><ContentTemplate>
        <asp:Label ID="Label4" runat="server" Text="Sender:" />
        <asp:DropDownList ID="ddlSender" runat="server" AutoPostBack="True" OnSelectedIndexChanged="ddlSender_SelectedIndexChanged" />
    </ContentTemplate></asp:UpdatePanel>
    </td></tr>
    <tr><td>
    <asp:UpdatePanel ID="UpdatePanel4" runat="server"><ContentTemplate>
        <asp:Panel ID="Panel1" runat="server" GroupingText="Planned Schedule">
            <asp:Label ID="Label7" runat="server" Text="Date:" />
            <asp:TextBox ID="txtPlnScheduleDate" runat="server" />
            <asp:ImageButton ID="ImageButton1" runat="server" AlternateText="Calendar" />
            <asp:DropDownList ID="ddlHr" runat="server" />
            <asp:Label ID="Label8" runat="server" Text=":" />
            <asp:DropDownList ID="ddlMin" runat="server" />
            <asp:Label ID="Label9" runat="server" Text=" " />
            <asp:DropDownList ID="ddlFormat" runat="server" />
            <asp:Label ID="Label10" runat="server" Text=" " />
            <asp:Button ID="btnAddPlnSch" runat="server" Text="Add" />
            <cc1:CalendarExtender ID="CalendarExtender1" runat="server" TargetControlID="txtPlnScheduleDate" Format="yyyy-MM-dd" PopupButtonID="ImageButton1" />
        </asp:Panel>
    </ContentTemplate></asp:UpdatePanel>
    <asp:UpdatePanel ID="UpdatePanel12" runat="server"><ContentTemplate>
        <asp:Label ID="Label3" runat="server" Text="Planned Schedule Date Time:" /><br />
        <asp:ListBox ID="lstSchedule" runat="server" SelectionMode="Multiple" Rows="6" Width="250px" />
    </ContentTemplate></asp:UpdatePanel>
    <asp:UpdatePanel ID="UpdatePanel6" runat="server">
        <ContentTemplate>
            <asp:LinkButton ID="LinkButton1" runat="server" Text="History" />
            <asp:Button ID="btnRemPlSch" runat="server" Text="Remove" /><br />
            <asp:Label ID="Label6" runat="server" Text="Sent To:" />
            <asp:RadioButtonList ID="radSentTo" runat="server" RepeatDirection="Horizontal">
                <asp:ListItem Value="0" Text="Mobile Number" Selected="True" />
                <asp:ListItem Value="1" Text="Address Book" />
            </asp:RadioButtonList>
        </ContentTemplate>
        <Triggers><asp:PostBackTrigger ControlID="LinkButton1" /></Triggers>
    </asp:UpdatePanel>
    </td><td>
    <asp:UpdatePanel ID="UpdatePanel7" runat="server"><ContentTemplate>
        <asp:Label ID="Label16" runat="server" Text="Country:" />
        <asp:DropDownList ID="ddlMobileNet" runat="server" AutoPostBack="True" OnSelectedIndexChanged="ddlMobileNet_SelectedIndexChanged" />
    </ContentTemplate></asp:UpdatePanel>
    <asp:UpdatePanel ID="UpdatePanel15" runat="server"><ContentTemplate>
        <asp:Panel ID="Panel6" runat="server">
            <asp:Label ID="Label17" runat="server" Text="Mobile No:" />
            <asp:Label ID="lblMobileNet" runat="server" />
            <asp:TextBox ID="txtMobileNum" runat="server" MaxLength="12" />
            <asp:Label ID="lblExample" runat="server" Text="e.g. 123456789" />
            <asp:Button ID="btnAdd" runat="server" Text="Add" />
            <cc1:FilteredTextBoxExtender ID="FilteredTextBoxExtender1" runat="server" TargetControlID="txtMobileNum" FilterType="Numbers" />
        </asp:Panel>
    </ContentTemplate></asp:UpdatePanel>
    <asp:UpdatePanel ID="UpdatePanel9" runat="server"><ContentTemplate>
        <asp:Panel ID="Panel4" runat="server">
            <asp:Label ID="Label18" runat="server" Text="Contact List:" /><br />
            <asp:ListBox ID="lstContactList" runat="server" SelectionMode="Multiple" Rows="6" Width="250px" />
            <asp:Button ID="btnRemove" runat="server" Text="Remove" /><br />
            <asp:Label ID="lblCountList" runat="server" />
        </asp:Panel>
    </ContentTemplate></asp:UpdatePanel>
    </td></tr>
    <tr><td colspan="2">
    <asp:UpdatePanel ID="UpdatePanel13" runat="server"><ContentTemplate>
        <asp:Panel ID="Panel3" runat="server">
            <asp:Label ID="Label11" runat="server" Text="Message Header:" />
            <asp:Label ID="lblMsgHeader" runat="server" />
            <asp:Label ID="lblHeaderLength" runat="server" />
        </asp:Panel>
    </ContentTemplate></asp:UpdatePanel>
    <asp:UpdatePanel ID="UpdatePanel5" runat="server"><ContentTemplate>
        <asp:Label ID="Label20" runat="server" Text="Message Type:" />
        <asp:RadioButtonList ID="radMsgType" runat="server" RepeatDirection="Horizontal" AutoPostBack="True">
            <asp:ListItem Value="0" Text="Text" Selected="True" />
            <asp:ListItem Value="1" Text="Unicode" />
        </asp:RadioButtonList>
    </ContentTemplate></asp:UpdatePanel>
    <asp:UpdatePanel ID="UpdatePanel10" runat="server"><ContentTemplate>
        <asp:Panel ID="Panel2" runat="server">
            <asp:Label ID="Label5" runat="server" Text="Message:" />
            <asp:Label ID="lblMsgLength" runat="server" Text="160 characters per SMS." /><br />
            <asp:TextBox ID="txtMsg" runat="server" TextMode="MultiLine" Rows="5" Columns="60" />
        </asp:Panel>
        <asp:Label ID="lblCharLength" runat="server" Text="0 characters." />
    </ContentTemplate></asp:UpdatePanel>
    <asp:UpdatePanel ID="UpdatePanel11" runat="server">
        <ContentTemplate>
            <asp:Button ID="btnReset" runat="server" Text="Reset" OnClick="btnReset_Click1" />
            <asp:Button ID="btnSend" runat="server" Text="Send" OnClick="btnSend_Click" />
            <asp:Button ID="btnBck" runat="server" Text="Back" OnClick="btnBck_Click" />
        </ContentTemplate>
        <Triggers><asp:PostBackTrigger ControlID="btnBck" /></Triggers>
    </asp:UpdatePanel>
    <asp:UpdatePanel ID="UpdatePanel14" runat="server"><ContentTemplate>
        <asp:Label ID="lblErrMsg" runat="server" ForeColor="Red" />
        <asp:Label ID="lblSuccessMsg" runat="server" ForeColor="Green" />
    </ContentTemplate></asp:UpdatePanel>
    </td></tr>
    </table>
</form>
</body>
</html>
