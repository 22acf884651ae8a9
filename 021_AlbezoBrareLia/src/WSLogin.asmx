<%@ WebService Language="VB" CodeBehind="WSLogin.asmx.vb" Class="Albezo.BrareLia.WSLogin" %>
