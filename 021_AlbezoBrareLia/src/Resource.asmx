<%@ WebService Language="VB" CodeBehind="Resource.asmx.vb" Class="Albezo.BrareLia.Resource" %>
