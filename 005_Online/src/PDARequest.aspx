<%@ Page Inherits="Online.PDARequest" %>
