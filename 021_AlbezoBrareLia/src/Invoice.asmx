<%@ WebService Language="VB" CodeBehind="Invoice.asmx.vb" Class="Albezo.BrareLia.Invoice" %>
