<%@ Page Language="C#" AutoEventWireup="false" Inherits="SSWeb.Logout" EnableSessionState="True" %>
