<%@ Page Language="C#" AutoEventWireup="false" Inherits="SSWeb.Default" MasterPageFile="~/MasterPages/Default/Root.Master" %>
