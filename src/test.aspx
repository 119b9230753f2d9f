<%@ Page Inherits="PelviVik.test" AutoEventWireup="false" %>
<%@ Register TagPrefix="dramerix" TagName="Login" Src="DRAMERIX_Login_CS.ascx" %>
<html>
<body>
<form runat="server">
<dramerix:Login id="Login" runat="server" />
<asp:Label id="lblLogin" runat="server" />
</form>
</body>
</html>
