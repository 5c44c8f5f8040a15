<%@ Page Language="C#" AutoEventWireup="false" Inherits="RadiologyAjaxRequest" %>
