<%@ WebService Language="VB" CodeBehind="KMVersion.vb" Class="Albezo.BrareLia.KMVersion" %>
