<%@ Page AutoEventWireup="false" Inherits="cgWebQuery._Default" %>
