<%@ Application Language="C#" Inherits="MMS.Global" %>
