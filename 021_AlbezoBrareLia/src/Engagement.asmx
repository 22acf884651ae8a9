<%@ WebService Language="VB" CodeBehind="Engagement.asmx.vb" Class="Albezo.BrareLia.Engagement" %>
