<%@ WebHandler Class="ParkMagic" %>
