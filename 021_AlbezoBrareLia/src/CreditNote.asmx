<%@ WebService Language="VB" CodeBehind="CreditNote.asmx.vb" Class="Albezo.BrareLia.CreditNote" %>
