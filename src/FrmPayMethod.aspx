<%@ Page Language="C#" AutoEventWireup="false" Inherits="AppCtrlCustom.FrmPayMethod" %>
<!DOCTYPE html>
<html>
<head>
    <meta charset="utf-8" />
    <title>付款對象</title>
</head>
<body>
    <form id="form1" runat="server">
        <p>
            <asp:RadioButton ID="rdo1" runat="server" GroupName="PaidFrom" Text="廠商" />
            <asp:TextBox ID="txtFactory" runat="server" />
            <asp:Label ID="Label1" runat="server" Text="本案款項逕付廠商{@Option1}。" />
        </p>
        <p>
            <asp:RadioButton ID="rdo2" runat="server" GroupName="PaidFrom" Text="個人" />
            <asp:TextBox ID="txtPerson" runat="server" />
            <asp:Label ID="Label2" runat="server" Text="本案款項逕付{@Option2}。" />
        </p>
        <p>
            <asp:RadioButton ID="rdo3" runat="server" GroupName="PaidFrom" Text="零用金" />
            <asp:Label ID="Label3" runat="server" Text="本案款項由{@Option3}。" />
        </p>
        <p>
            <asp:Button ID="BtnSave" runat="server" Text="存檔" />
            <asp:Button ID="BtnDel" runat="server" Text="刪除" />
            <asp:Label ID="LBMsg" runat="server" />
        </p>
    </form>
</body>
</html>
