<%@ WebService Class="Online.Online" %>
