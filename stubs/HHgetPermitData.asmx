<%@ WebService Class="HHgetPermitData" %>
