<%@ WebService Class="HHQueryWS" %>
