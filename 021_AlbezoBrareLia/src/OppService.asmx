<%@ WebService Language="VB" CodeBehind="OppService.asmx.vb" Class="Albezo.BrareLia.OppService" %>
