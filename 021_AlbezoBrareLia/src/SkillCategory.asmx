<%@ WebService Language="VB" CodeBehind="SkillCategory.vb" Class="Albezo.BrareLia.SkillCategory" %>
