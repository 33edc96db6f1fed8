<%@ Application Inherits="ObtaVia.Global_asax" %>
