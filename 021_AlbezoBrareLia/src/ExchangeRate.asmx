<%@ WebService Language="VB" CodeBehind="ExchangeRate.asmx.vb" Class="Albezo.BrareLia.ExchangeRate" %>
