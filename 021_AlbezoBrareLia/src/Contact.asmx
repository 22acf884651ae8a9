<%@ WebService Language="VB" CodeBehind="Contact.asmx.vb" Class="Albezo.BrareLia.Contact" %>
