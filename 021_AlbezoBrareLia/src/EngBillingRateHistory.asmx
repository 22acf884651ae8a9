<%@ WebService Language="VB" CodeBehind="EngBillingRateHistory.asmx.vb" Class="Albezo.BrareLia.EngBillingRateHistory" %>
