<%@ WebService Language="VB" CodeBehind="EngFixedFee.asmx.vb" Class="Albezo.BrareLia.EngFixedFee" %>
