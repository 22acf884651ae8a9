<%@ WebService Language="VB" CodeBehind="ApiCustomer.asmx.vb" Class="Albezo.BrareLia.Customer" %>
