<%@ Control Inherits="PelviVik.DRAMERIX_Login" AutoEventWireup="false" %>
<asp:ImageButton id="dramerix_btnLogin" runat="server" ImageUrl="images/login.png" AlternateText="Log in" />
<asp:ImageButton id="btnFailedReset" runat="server" ImageUrl="images/reset.png" AlternateText="Reset failed login" />
