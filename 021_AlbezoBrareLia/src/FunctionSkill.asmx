<%@ WebService Language="VB" CodeBehind="FunctionSkill.vb" Class="Albezo.BrareLia.FunctionSkill" %>
