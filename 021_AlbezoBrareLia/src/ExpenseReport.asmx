<%@ WebService Language="VB" CodeBehind="ExpenseReport.asmx.vb" Class="Albezo.BrareLia.ExpenseReport" %>
