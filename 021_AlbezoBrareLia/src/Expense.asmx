<%@ WebService Language="VB" CodeBehind="Expense.asmx.vb" Class="Albezo.BrareLia.Expense" %>
