<%@ Application Inherits="Global" Language="VB" %>
