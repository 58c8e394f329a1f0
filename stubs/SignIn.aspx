<%@ Page Language="C#" AutoEventWireup="false" Inherits="SignIn" %>
