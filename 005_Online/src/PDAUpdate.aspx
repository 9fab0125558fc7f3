<%@ Page Inherits="Online.PDAUpdate" %>
