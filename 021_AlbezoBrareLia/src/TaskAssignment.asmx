<%@ WebService Language="VB" CodeBehind="TaskAssignment.asmx.vb" Class="Albezo.BrareLia.TaskAssignment" %>
