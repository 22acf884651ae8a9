<%@ WebService Language="VB" CodeBehind="ws_All.asmx.vb" Class="Albezo.BrareLia.LookupIds" %>
