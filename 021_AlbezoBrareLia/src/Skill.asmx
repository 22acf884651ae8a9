<%@ WebService Language="VB" CodeBehind="Skill.vb" Class="Albezo.BrareLia.Skill" %>
