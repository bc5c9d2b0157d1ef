<%-- Stands in for the hospital system's sign-in: see SignIn.aspx.vb. --%>
<%@ Page AutoEventWireup="false" Inherits="Stubs_SignIn" %>
