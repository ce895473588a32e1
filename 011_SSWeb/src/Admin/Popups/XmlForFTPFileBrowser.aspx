<%@ Page Language="C#" AutoEventWireup="false" Inherits="SSWeb.Admin.Popups.XmlForFTPFileBrowser" %>
