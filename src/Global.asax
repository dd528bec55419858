<%@ Application Language="vb" Inherits="CodesearchWebApp.Global" %>
