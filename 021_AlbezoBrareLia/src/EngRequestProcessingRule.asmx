<%@ WebService Language="VB" CodeBehind="EngRequestProcessingRule.asmx.vb" Class="Albezo.BrareLia.EngRequestProcessingRule" %>
