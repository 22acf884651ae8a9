<%@ WebService Language="VB" CodeBehind="ResourceAddress.asmx.vb" Class="Albezo.BrareLia.ResourceAddress" %>
