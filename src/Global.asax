<%@ Application Inherits="SierraWebApi.WebApiApplication" %>
