<%@ WebService Language="VB" CodeBehind="SkillCompetency.vb" Class="Albezo.BrareLia.SkillCompetency" %>
