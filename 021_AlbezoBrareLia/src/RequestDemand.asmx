<%@ WebService Language="VB" CodeBehind="RequestDemand.asmx.vb" Class="Albezo.BrareLia.RequestDemand" %>
