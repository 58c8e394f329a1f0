<%@ Page Language="C#" AutoEventWireup="false" Inherits="PharmacyAjaxRequest" %>
