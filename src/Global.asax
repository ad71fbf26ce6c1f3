<%@ Application Inherits="cgWebQuery.Global" %>
