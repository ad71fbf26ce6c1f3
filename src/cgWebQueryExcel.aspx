<%@ Page AutoEventWireup="false" Inherits="cgWebQuery.cgWebQueryExcel" %>
