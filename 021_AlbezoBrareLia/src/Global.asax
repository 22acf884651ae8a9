<%@ Application CodeBehind="Global_asax.vb" Inherits="Albezo.BrareLia.Global_asax" %>
