<%@ WebService Language="VB" CodeBehind="EngRequestSLA.asmx.vb" Class="Albezo.BrareLia.EngRequestSLA" %>
