<%@ Application Inherits="DBManage.Global" %>
