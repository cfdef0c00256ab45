<%@ Application Inherits="Valtatia.PCS.Mobile.WebService.WebApiApplication" %>
