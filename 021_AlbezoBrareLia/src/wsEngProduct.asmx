<%@ WebService Language="VB" CodeBehind="wsEngProduct.asmx.vb" Class="Albezo.BrareLia.EngProduct" %>
