<%@ WebService Language="VB" CodeBehind="Request.asmx.vb" Class="Albezo.BrareLia.Request" %>
