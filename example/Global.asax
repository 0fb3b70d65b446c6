<%@ Application Inherits="Umbraco.Web.UmbracoApplication" %>
