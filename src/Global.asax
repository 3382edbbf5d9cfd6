<%@ Application Inherits="SyncfusionASPNETApplication40.Global_asax" %>
