<%@ Application Inherits="PelviVik.Global" %>
