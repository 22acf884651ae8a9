<%@ WebService Language="VB" CodeBehind="EngSplitBillingRule.asmx.vb" Class="Albezo.BrareLia.EngSplitBillingRule" %>
