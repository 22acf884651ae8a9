<%@ WebService Language="VB" CodeBehind="EngRevRec.asmx.vb" Class="Albezo.BrareLia.EngRevRec" %>
