<%@ WebService Language="VB" CodeBehind="ApiOppProduct.asmx.vb" Class="Albezo.BrareLia.OppProduct" %>
