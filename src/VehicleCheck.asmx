<%@ WebService Class="VehicleCheck" %>
