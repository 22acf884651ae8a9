<%@ WebService Language="VB" CodeBehind="EngBillingRate.asmx.vb" Class="Albezo.BrareLia.EngBillingRate" %>
