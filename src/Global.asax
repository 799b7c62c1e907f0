<%@ Application Inherits="PasswordstateMobile.global_asax" %>
