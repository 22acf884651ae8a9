<%@ WebService Language="VB" CodeBehind="EngWorkCodeLocation.asmx.vb" Class="Albezo.BrareLia.EngWorkCodeLocation" %>
