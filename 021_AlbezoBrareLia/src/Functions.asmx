<%@ WebService Language="VB" CodeBehind="Functions.asmx.vb" Class="Albezo.BrareLia.Functions" %>
