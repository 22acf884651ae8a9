<%@ WebService Language="VB" CodeBehind="Product.asmx.vb" Class="Albezo.BrareLia.Product" %>
