<%@ Application Language="C#" Inherits="UI.ZenroVan.Web.Global_asax" %>
