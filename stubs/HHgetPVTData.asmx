<%@ WebService Class="HHgetPVTData" %>
