<%@ WebService Language="VB" CodeBehind="ResourceRate.asmx.vb" Class="Albezo.BrareLia.ResourceRate" %>
