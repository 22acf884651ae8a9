<%@ WebService Language="VB" CodeBehind="Task.vb" Class="Albezo.BrareLia.Task" %>
