<%@ Application Language="C#" Inherits="DordeTra.Host.Global" %>
