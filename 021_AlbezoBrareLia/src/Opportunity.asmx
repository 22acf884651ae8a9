<%@ WebService Language="VB" CodeBehind="Opportunity.asmx.vb" Class="Albezo.BrareLia.Opportunity" %>
