<%@ WebService Language="VB" CodeBehind="Time.asmx.vb" Class="Albezo.BrareLia.Time" %>
