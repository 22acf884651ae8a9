<%@ WebService Language="VB" CodeBehind="ResourcePayroll.asmx.vb" Class="Albezo.BrareLia.ResourcePayroll" %>
