<%@ Page Inherits="Online.PDAUpdate" AutoEventWireup="false" %>
