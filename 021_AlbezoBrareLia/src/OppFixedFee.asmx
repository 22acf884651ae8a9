<%@ WebService Language="VB" CodeBehind="OppFixedFee.asmx.vb" Class="Albezo.BrareLia.OppFixedFee" %>
