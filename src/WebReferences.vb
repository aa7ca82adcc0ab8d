' Client proxies of the three web references, in the style of generated proxies. Each takes its
' URL from the appSettings entry named after its class.
Namespace getPermitData
    ''' <summary>
    ''' The request and response messages are built in this XML namespace, so it must equal the
    ''' service's namespace.
    ''' </summary>
    <System.Web.Services.WebServiceBinding([Namespace]:="http://gticket.welsanex.ie/")> _
    Public Class HHgetPermitData
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol

        ''' <summary>
        ''' Nothing else here sets Url, so a missing appSettings key leaves it Nothing.
        ''' </summary>
        Public Sub New()
            Me.Url = System.Configuration.ConfigurationManager.AppSettings("getPermitData.HHgetPermitData")
        End Sub

        ''' <summary>
        ''' The SOAPAction header comes from this attribute. The name passed to Invoke must equal
        ''' this method's name, because the framework finds the method's metadata by that name.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethod("http://gticket.welsanex.ie/HHGetPermitByReg")> _
        Public Function HHGetPermitByReg(ByVal request As HHGetPermitByRegRequest) As HHGetPermitByRegResponse
            ' Invoke blocks until the answer arrives and returns the deserialized result as the
            ' first element. A SOAP fault raises a SoapException instead.
            Dim results() As Object = Me.Invoke("HHGetPermitByReg", New Object() {request})
            Return CType(results(0), HHGetPermitByRegResponse)
        End Function

        ''' <summary>
        ''' Begin and End make the same call without blocking. End must get the IAsyncResult that
        ''' Begin returned, and End rethrows any failure of the call.
        ''' </summary>
        Public Function BeginHHGetPermitByReg(ByVal request As HHGetPermitByRegRequest, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("HHGetPermitByReg", New Object() {request}, callback, asyncState)
        End Function

        Public Function EndHHGetPermitByReg(ByVal asyncResult As System.IAsyncResult) As HHGetPermitByRegResponse
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0), HHGetPermitByRegResponse)
        End Function
    End Class

    Public Class HHGetPermitByRegRequest
        Public plateNumber As String
        Public vehicleCountryID, vehicleCategoryID, vehicleTypeID As Integer
        Public locale, operation As String
    End Class

    Public Class HHGetPermitByRegResponse
        ''' <summary>
        ''' HHgetPermitData in Stubs.vb answers 702 with an empty array when no permit is found. It
        ''' answers 700 when the lookup throws, and then Permits is Nothing, so callers must test
        ''' the code before reading Permits.
        ''' </summary>
        Public response_code As Integer
        Public Permits() As Permit
    End Class

    ''' <summary>
    ''' The serializer maps these public fields to XML elements by name, so renaming a field changes
    ''' the wire format. The stub's Fill also sets them from Data.xml attributes by name.
    ''' </summary>
    Public Class Permit
        Public permitNumber, permitType As String
        Public dateIssued, dateValidUntil As DateTime
        Public stage As String
        Public stageID As Integer
        Public zone As String
        Public renewalFees As Decimal
        Public renewable As Boolean
        Public gracePeriod As Integer
    End Class
End Namespace

Namespace getPvtData
    <System.Web.Services.WebServiceBinding([Namespace]:="http://gticket.welsanex.ie/")> _
    Public Class HHgetPVTData
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol

        Public Sub New()
            Me.Url = System.Configuration.ConfigurationManager.AppSettings("getPvtData.HHgetPVTData")
        End Sub

        <System.Web.Services.Protocols.SoapDocumentMethod("http://gticket.welsanex.ie/HHgetPVTsByReg")> _
        Public Function HHgetPVTsByReg(ByVal request As HHGetPVTsRequest) As HHGetPVTsResponse
            Dim results() As Object = Me.Invoke("HHgetPVTsByReg", New Object() {request})
            Return CType(results(0), HHGetPVTsResponse)
        End Function

        ''' <summary>
        ''' This Begin and End pair works like the permit pair above and has the same rule for the
        ''' IAsyncResult.
        ''' </summary>
        Public Function BeginHHgetPVTsByReg(ByVal request As HHGetPVTsRequest, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("HHgetPVTsByReg", New Object() {request}, callback, asyncState)
        End Function

        Public Function EndHHgetPVTsByReg(ByVal asyncResult As System.IAsyncResult) As HHGetPVTsResponse
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0), HHGetPVTsResponse)
        End Function
    End Class

    Public Class HHGetPVTsRequest
        Public plateNumber As String
        Public vehicleCountryID, vehicleCategoryID, vehicleTypeID As Integer
        ''' <summary>
        ''' When includeClosed is False, the PVT service in Stubs.vb drops records whose closed
        ''' attribute is "true".
        ''' </summary>
        Public includeClosed As Boolean
        Public locale, operation As String
    End Class

    Public Class HHGetPVTsResponse
        ''' <summary>
        ''' Unlike the permit codes, 100 here means no PVTs were found, not a failure. A failed
        ''' lookup (120) leaves PVTs Nothing, while 100 gives an empty array.
        ''' </summary>
        Public response_code As Integer
        Public PVTs() As PVT
    End Class

    Public Class PVT
        Public pvtNumber As String
        Public issueDate As DateTime
        Public stage As String
        Public stageID As Integer
        Public vehicleCountry, vehicleCategory, vehicleType, plateNumber, location As String
        Public amount As Decimal
        Public canBePaid As Boolean
    End Class
End Namespace

Namespace HHQuery
    <System.Web.Services.WebServiceBinding([Namespace]:="http://gticket.welsanex.ie/")> _
    Public Class HHQueryWS
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol

        ''' <summary>
        ''' Only a synchronous call is declared for this service, so this proxy has no Begin or End
        ''' pair.
        ''' </summary>
        Public Sub New()
            Me.Url = System.Configuration.ConfigurationManager.AppSettings("HHQuery.HHQueryWS")
        End Sub

        <System.Web.Services.Protocols.SoapDocumentMethod("http://gticket.welsanex.ie/getDataForHandheld")> _
        Public Function getDataForHandheld(ByVal request As HHQueryWSRequest) As HHQueryWSResponse
            Dim results() As Object = Me.Invoke("getDataForHandheld", New Object() {request})
            Return CType(results(0), HHQueryWSResponse)
        End Function
    End Class

    Public Class HHQueryWSRequest
        ''' <summary>
        ''' The service in Stubs.vb answers "Success" only if all five IDs are found in its data.
        ''' Otherwise it answers a failure message.
        ''' </summary>
        Public countryID, categoryID, typeID, locationID, attendantID As Integer
    End Class

    Public Class HHQueryWSResponse
        ''' <summary>
        ''' On failure only statusMessage is set, and every name field stays Nothing.
        ''' </summary>
        Public statusMessage, country, category, type, permitZone, locationName, attendantName As String
    End Class
End Namespace
