<%@ WebService Language="VB" CodeBehind="ApiExpense.asmx.vb" Class="Albezo.BrareLia.OppExpense" %>
