<%@ Page Language="C#" AutoEventWireup="false" Inherits="SSWeb.Client.Popups.XmlFromSitePaths" %>
