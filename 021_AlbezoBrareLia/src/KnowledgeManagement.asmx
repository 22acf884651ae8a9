<%@ WebService Language="VB" CodeBehind="KnowledgeManagement.asmx.vb" Class="Albezo.BrareLia.KnowledgeManagement" %>
