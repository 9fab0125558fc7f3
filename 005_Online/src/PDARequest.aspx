<%@ Page Inherits="Online.PDARequest" AutoEventWireup="false" %>
