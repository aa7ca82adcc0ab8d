' Stand-ins for the servers VehicleCheck calls and that can't be had here: the permit, PVT and
' HHQueryWS web services and the ParkMagic REST API. Each answers from Data.xml beside this file.

Public Module StubData
    ''' <summary>The stand-ins' data file, read anew on each call.</summary>
    Public Function Data() As XElement
        Return XElement.Load(System.Web.Hosting.HostingEnvironment.MapPath("~/Data.xml"))
    End Function

    ''' <summary>Fills the fields of a record from the attributes of the same names.</summary>
    Public Function Fill(Of T As New)(ByVal element As XElement) As T
        Dim record As New T()
        For Each field In GetType(T).GetFields()
            If element.Attribute(field.Name) IsNot Nothing Then
                field.SetValue(record, Convert.ChangeType(element.Attribute(field.Name).Value, field.FieldType, Globalization.CultureInfo.InvariantCulture))
            End If
        Next
        Return record
    End Function

    ''' <summary>The records kept for a vehicle, matched by plate, country and category.</summary>
    Public Function ForVehicle(ByVal name As String, ByVal plate As String, ByVal countryID As Integer, ByVal categoryID As Integer) As IEnumerable(Of XElement)
        Return Data().Elements(name).Where(Function(e) e.@plate = plate AndAlso e.@countryID = countryID AndAlso e.@categoryID = categoryID)
    End Function
End Module

''' <summary>Stand-in for the permit web service: 701 permits found, 702 none, 700 when the lookup fails.</summary>
<System.Web.Services.WebService([Namespace]:="http://gticket.welsanex.ie/")> _
Public Class HHgetPermitData
    <System.Web.Services.WebMethod()> _
    Public Function HHGetPermitByReg(ByVal request As getPermitData.HHGetPermitByRegRequest) As getPermitData.HHGetPermitByRegResponse
        Dim response As New getPermitData.HHGetPermitByRegResponse With {.response_code = 700}
        Try
            response.Permits = ForVehicle("Permit", request.plateNumber, request.vehicleCountryID, request.vehicleCategoryID).Select(AddressOf Fill(Of getPermitData.Permit)).ToArray()
            response.response_code = If(response.Permits.Length > 0, 701, 702)
        Catch ex As Exception
            response.Permits = Nothing
        End Try
        Return response
    End Function
End Class

''' <summary>Stand-in for the PVT web service: 110 PVTs found, 100 none, 120 when the lookup fails.</summary>
<System.Web.Services.WebService([Namespace]:="http://gticket.welsanex.ie/")> _
Public Class HHgetPVTData
    <System.Web.Services.WebMethod()> _
    Public Function HHgetPVTsByReg(ByVal request As getPvtData.HHGetPVTsRequest) As getPvtData.HHGetPVTsResponse
        Dim response As New getPvtData.HHGetPVTsResponse With {.response_code = 120}
        Try
            response.PVTs = ForVehicle("PVT", request.plateNumber, request.vehicleCountryID, request.vehicleCategoryID).
                Where(Function(e) request.includeClosed OrElse e.@closed <> "true").Select(AddressOf Fill(Of getPvtData.PVT)).ToArray()
            response.response_code = If(response.PVTs.Length > 0, 110, 100)
        Catch ex As Exception
            response.PVTs = Nothing
        End Try
        Return response
    End Function
End Class

''' <summary>Stand-in for HHQueryWS: the names kept for the IDs given.</summary>
<System.Web.Services.WebService([Namespace]:="http://gticket.welsanex.ie/")> _
Public Class HHQueryWS
    <System.Web.Services.WebMethod()> _
    Public Function getDataForHandheld(ByVal request As HHQuery.HHQueryWSRequest) As HHQuery.HHQueryWSResponse
        Dim stored = Data()
        Dim find = Function(name As String, id As Integer) stored.Elements(name).FirstOrDefault(Function(e) e.@id = id)
        Dim country = find("Country", request.countryID), category = find("Category", request.categoryID), type = find("Type", request.typeID)
        Dim location = find("Location", request.locationID), attendant = find("Attendant", request.attendantID)
        If {country, category, type, location, attendant}.Contains(Nothing) Then
            Return New HHQuery.HHQueryWSResponse With {.statusMessage = "No data found for the IDs given"}
        End If
        Return New HHQuery.HHQueryWSResponse With {.statusMessage = "Success", .country = country.@name, .category = category.@name,
            .type = type.@name, .permitZone = location.@permitZone, .locationName = location.@name, .attendantName = attendant.@name}
    End Function
End Class

''' <summary>
''' Stand-in for the ParkMagic REST API: checks the Basic credentials and the warden, and answers the
''' parking kept for the userReference, a plate or a parking barcode.
''' </summary>
Public Class ParkMagic
    Implements System.Web.IHttpHandler

    Public ReadOnly Property IsReusable As Boolean Implements System.Web.IHttpHandler.IsReusable
        Get
            Return True
        End Get
    End Property

    Public Sub ProcessRequest(ByVal context As System.Web.HttpContext) Implements System.Web.IHttpHandler.ProcessRequest
        Dim request = XElement.Load(context.Request.InputStream)
        Dim field = Function(name As String) request.Elements().FirstOrDefault(Function(e) e.Name.LocalName = name)?.Value
        Dim settings = System.Configuration.ConfigurationManager.AppSettings
        Dim credentials = Convert.ToBase64String(System.Text.Encoding.ASCII.GetBytes(settings("parkMagicUsername") & ":" & settings("parkMagicPassword")))
        Dim stored = Data()
        Dim reference = field("userReference")
        Dim parked = stored.Elements("Parked").Where(Function(e) e.@userReference = reference OrElse e.@barcode = reference).ToList()
        Dim message As String = Nothing
        If context.Request.Headers("Authorization") <> "Basic " & credentials Then
            message = "Authorisation has been denied for this request."
        ElseIf Not stored.Elements("Warden").Any(Function(e) e.@id = field("wardenID")) Then
            message = "Warden not recognised."
        ElseIf parked.Count = 0 Then
            message = "User not found."
        End If
        Dim answer = <ParkedUsers>
                         <parked><%= From p In If(message Is Nothing, parked, New List(Of XElement)) Select
                                     <d2p2:ParkedUserDetails>
                                         <d2p1:userReference><%= p.@userReference %></d2p1:userReference>
                                         <d2p1:expiryTime><%= p.@expiryTime %></d2p1:expiryTime>
                                         <d2p1:zoneName><%= p.@zoneName %></d2p1:zoneName>
                                     </d2p2:ParkedUserDetails> %></parked>
                         <status>
                             <d2p1:response><%= If(message, "Success") %></d2p1:response>
                             <d2p1:success><%= If(message Is Nothing, "true", "false") %></d2p1:success>
                         </status>
                     </ParkedUsers>
        context.Response.ContentType = "application/xml"
        context.Response.Write(answer.ToString())
    End Sub
End Class
