<%@ WebService Language="VB" CodeBehind="EngProjectedResource.asmx.vb" Class="Albezo.BrareLia.EngProjectedResource" %>
