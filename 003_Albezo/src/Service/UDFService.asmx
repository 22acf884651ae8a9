<%@ WebService Language="VB" CodeBehind="UDFService.asmx.vb" Class="Albezo.Service.UDFService" %>
