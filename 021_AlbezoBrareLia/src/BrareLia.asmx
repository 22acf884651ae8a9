<%@ WebService Language="VB" CodeBehind="BrareLia.asmx.vb" Class="Albezo.BrareLia.RequestTime" %>
