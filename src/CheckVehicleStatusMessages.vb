''' <summary>What the handheld sends to CheckVehicleStatus.</summary>
Public Class CheckVehicleStatusRequest
    ''' <summary>
    ''' The tests leave ParkingBarcode empty unless they check the barcode lookup, and they send
    ''' hhDateTime as a local time with no offset.
    ''' </summary>
    Public TicketNumber, Reg, Tariff, Handheld, SoftwareVersion, UserType, Locale, ParkingBarcode As String
    Public VehicleCountry, VehicleCategory, VehicleType, Make, Model, Colour, ContraventionCode, Location As Integer
    Public Attendant, OrganisationID, FixType, SatsCount, SatsUsed, Heading, PDop, VDop, HDop As Integer
    Public hhDateTime As DateTime
    Public Latitude, Longitude, Speed As Double
End Class

''' <summary>What CheckVehicleStatus answers.</summary>
Public Class CheckVehicleStatusResponse
    Public ActionToTake As String
    Public IssueTicket As Boolean
    ''' <summary>
    ''' ObservedMinutes is 0 in the tests except where a matching payment had already expired before
    ''' the handheld's time.
    ''' </summary>
    Public ContraventionCode, ObservedMinutes As Integer
    Public SummaryInfo, DetailedInfo As String
End Class
