<%@ WebService Language="VB" CodeBehind="wsEngFixedFeeItem.asmx.vb" Class="Albezo.BrareLia.EngFixedFeeItem" %>
