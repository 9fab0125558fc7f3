<%@ WebService Class="Online.CentralService" %>
