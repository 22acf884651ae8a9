<%@ WebService Language="VB" CodeBehind="Project.asmx.vb" Class="Albezo.BrareLia.Project" %>
