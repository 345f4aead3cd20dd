<%@ Application Codebehind="Global.asax.vb" Inherits="Feedback.MvcApplication" Language="VB" %>
