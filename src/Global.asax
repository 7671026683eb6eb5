<%@ Application Inherits="TelreLor.WebAccess.Global_asax" %>
