' Takes a handheld's vehicle check, gathers what is known about the plate from four outside
' sources, and passes it to a decision library whose verdict becomes the response. The permit and
' PVT lookups start asynchronously first. The HHQueryWS call and the REST payment lookup in
' InvokeParkMagic then run synchronously, and only after that does the method wait up to 15
' seconds for each async result. Each source's output becomes lists of SqlParameter given to a
' clone of the DecisionMaker held in Application state. Any failure goes through ProcessError,
' which fills the response with a failure message looked up by locale and sets serviceFailure, and
' the method then jumps to FindNoMore.
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Web
Imports System.IO
Imports gTicket.DAL
Imports System.Data.SqlClient
Imports System.Text
Imports System.Net
Imports System.Xml

''' <summary>
''' ASMX creates a new instance of this class for each call, so the instance fields below hold the
''' state of one request only and are never shared between calls.
''' </summary>
<System.Web.Services.WebService(Namespace:="http://gticket.welsanex.ie/")> _
<System.Web.Services.WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)> _
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class VehicleCheck
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Copied from Application state at the start of every call; BuildLogString and ProcessError
    ''' read these fields rather than Application directly.
    ''' </summary>
    Public logFileName As String
    Public debugOn As Boolean
    Public serviceRevisionNumber As String
    Public writeTimeStamp As Boolean
    Public decisionLibraryConnString As String

    ''' <summary>
    ''' The response being built. ProcessError also writes into it, so after a failure it holds the
    ''' failure message instead of a decision.
    ''' </summary>
    Private objResponse As CheckVehicleStatusResponse
    'Permit web service objects
    Private CheckPermits As getPermitData.HHgetPermitData
    Private permitReq As getPermitData.HHGetPermitByRegRequest
    Private permitRes As getPermitData.HHGetPermitByRegResponse
    'PVT web service objects
    Private CheckPVTs As getPvtData.HHgetPVTData
    Private pvtReq As getPvtData.HHGetPVTsRequest
    Private pvtRes As getPvtData.HHGetPVTsResponse
    'HHQueryWS web service objects
    Private getDataProxy As HHQuery.HHQueryWS
    Private getDataReq As HHQuery.HHQueryWSRequest
    Private getDataRes As HHQuery.HHQueryWSResponse

    ''' <summary>
    ''' These stay Nothing unless the matching service answered with its found code (701 for
    ''' permits, 110 for PVTs). While Nothing, no records from that source reach the decision
    ''' library.
    ''' </summary>
    Private permitResponse() = Nothing
    Private pvtResponse() = Nothing
    ''' <summary>
    ''' Set only by ProcessError. Once it is True, the next check in CheckVehicleStatus jumps to
    ''' FindNoMore, and the response keeps the failure values.
    ''' </summary>
    Private serviceFailure As Boolean = False
    Private m_maker As DecisionLibrary.Welsanex.DecisionLibrary.DecisionMaker
    ''' <summary>
    ''' Kept from the request so ProcessError can send the same contravention code back when a
    ''' failure stops the check.
    ''' </summary>
    Private contraCode As Int32
    ''' <summary>
    ''' The handheld's locale, used by ProcessError to choose which failure message to read from the
    ''' database.
    ''' </summary>
    Private hhLocale As String
    Private tw As TextWriter
    ''' <summary>
    ''' Collects every log line of this call. It is written to the file in one piece at the end of
    ''' CheckVehicleStatus, and stays Nothing when debugOn is False.
    ''' </summary>
    Private logString As String = Nothing
    Private CheckParkMagic As HttpWebRequest
    ''' <summary>
    ''' Raw XML reply from the last InvokeParkMagic call. It is cleared at the start of each call,
    ''' so after a retry with the barcode it holds only the barcode reply.
    ''' </summary>
    Private parkMagicData As String = Nothing
    ' Calls run at the same time and share one log file, so they take turns to write it.
    Private Shared ReadOnly logFileLock As New Object()

    ''' <summary>
    ''' The response is returned on every path that reaches the end. After FindNoMore it carries
    ''' whatever ProcessError or the decision library last wrote into it.
    ''' </summary>
    <WebMethod()> _
    Public Function CheckVehicleStatus(ByVal objRequest As CheckVehicleStatusRequest) As CheckVehicleStatusResponse

        ' These must be loaded before the first BuildLogString call, because debugOn decides
        ' whether anything is logged and logFileName is needed at the end.
        logFileName = Application("logFileName")
        debugOn = Application("debugOn")
        serviceRevisionNumber = Application("serviceRevisionNumber")
        writeTimeStamp = Application("writeTimeStamp")
        decisionLibraryConnString = Application("decisionLibraryConnString")

        'Log the contents of the request
        BuildLogString("AttendantID " & objRequest.Attendant & ", quering Vehicle Details - PlateNo:" & objRequest.Reg & _
                        ", PlateCountryID:" & objRequest.VehicleCountry & _
                        ", PlateCategoryID:" & objRequest.VehicleCategory & _
                        ", PlateTypeID:" & objRequest.VehicleType & _
                        ", TicketNumber:" & objRequest.TicketNumber & _
                        ", MakeID:" & objRequest.Make & _
                        ", ModelID:" & objRequest.Model & _
                        ", ColourID:" & objRequest.Colour & _
                        ", ContraCode:" & objRequest.ContraventionCode & _
                        ", LocationID:" & objRequest.Location & _
                        ", Tariff/Bay:" & objRequest.Tariff & _
                        ", Handheld:" & objRequest.Handheld & _
                        ", S/W version:" & objRequest.SoftwareVersion & _
                        ", UserType:" & objRequest.UserType & _
                        ", Locale:" & objRequest.Locale & _
                        ", OrgID:" & objRequest.OrganisationID & _
                        ", hhDateTime:" & objRequest.hhDateTime & _
                        ", Latitude:" & objRequest.Latitude & _
                        ", Longitude:" & objRequest.Longitude & _
                        ", FixType:" & objRequest.FixType & _
                        ", SatsCount:" & objRequest.SatsCount & _
                        ", SatsUsed:" & objRequest.SatsUsed & _
                        ", Speed:" & objRequest.Speed & _
                        ", Heading:" & objRequest.Heading & _
                        ", PDop:" & objRequest.PDop & _
                        ", VDop:" & objRequest.VDop & _
                        ", HDop:" & objRequest.HDop & _
                        ", ParkingBarcode:" & objRequest.ParkingBarcode, writeTimeStamp)

        ' Created before any service call so that ProcessError, which writes into objResponse,
        ' always has an object to fill.
        objResponse = New CheckVehicleStatusResponse()

        Dim AsyncPermitResult As IAsyncResult = Nothing
        Dim AsyncPVTResult As IAsyncResult = Nothing
        ' Held in fields because ProcessError reads them from the instance, not from the request.
        Me.contraCode = objRequest.ContraventionCode
        Me.hhLocale = objRequest.Locale

        'Invoke the Permit web service asychronously
        'Initialize the permit web service object
        CheckPermits = New getPermitData.HHgetPermitData()
        permitReq = New getPermitData.HHGetPermitByRegRequest
        permitRes = New getPermitData.HHGetPermitByRegResponse

        'Populate the permit request object 
        permitReq.plateNumber = objRequest.Reg
        permitReq.vehicleCountryID = objRequest.VehicleCountry
        permitReq.vehicleCategoryID = objRequest.VehicleCategory
        ' The vehicle type is sent as -1 rather than the request's VehicleType. The PVT and
        ' HHQueryWS requests below do the same.
        permitReq.vehicleTypeID = -1
        permitReq.locale = "en"
        permitReq.operation = "HHWebService_CheckVehicleStatus"

        BuildLogString("Invoking the Permit web service asynchronously", writeTimeStamp)
        ' No callback or state is passed. The result is collected later by waiting on
        ' AsyncWaitHandle and calling EndHHGetPermitByReg, so this call runs while the synchronous
        ' work below proceeds.
        AsyncPermitResult = CheckPermits.BeginHHGetPermitByReg(permitReq, Nothing, Nothing)

        'Invoke the PVT web service asychronously
        'Initialize the PVTs web service object
        CheckPVTs = New getPvtData.HHgetPVTData()
        pvtReq = New getPvtData.HHGetPVTsRequest()
        pvtRes = New getPvtData.HHGetPVTsResponse()

        'Populate the PVT request object
        pvtReq.plateNumber = objRequest.Reg
        pvtReq.vehicleCountryID = objRequest.VehicleCountry
        pvtReq.vehicleCategoryID = objRequest.VehicleCategory
        pvtReq.vehicleTypeID = -1
        pvtReq.includeClosed = False
        pvtReq.locale = "en"
        pvtReq.operation = "HHWebService_CheckVehicleStatus"

        BuildLogString("Invoking the PVT web service asynchronously", writeTimeStamp)
        ' The PVT call is collected the same way as the permit call, after the synchronous calls
        ' have finished.
        AsyncPVTResult = CheckPVTs.BeginHHgetPVTsByReg(pvtReq, Nothing, Nothing)

        'Invoke the HHQueryWS web service to retrieve appropriate data for the handheld
        BuildLogString("Invoking the HHQueryWS web service synchronously", writeTimeStamp)

        'Populate the HHQueryWS request object
        getDataProxy = New HHQuery.HHQueryWS()
        getDataReq = New HHQuery.HHQueryWSRequest()
        getDataRes = New HHQuery.HHQueryWSResponse()


        getDataReq.countryID = objRequest.VehicleCountry
        getDataReq.categoryID = objRequest.VehicleCategory
        getDataReq.typeID = -1
        getDataReq.locationID = objRequest.Location
        getDataReq.attendantID = objRequest.Attendant

        Try
            ' The reply's attendantName is later sent to the REST lookup as the warden ID. Its
            ' country, category, type, permit zone and location name go into the decision request.
            getDataRes = getDataProxy.getDataForHandheld(getDataReq)

            If getDataRes.statusMessage = "Success" And getDataRes IsNot Nothing Then
                BuildLogString("HHQueryWS web service has returned data successfully, sending to decision making module", writeTimeStamp)
            Else
                BuildLogString("HHQueryWS web service did not get data", writeTimeStamp)
            End If
        Catch ex As Exception
            BuildLogString("Error calling the HHQueryWS web service", writeTimeStamp)
            ProcessError("HHQuery", ex)
        End Try

        ' A failure here skips the REST lookup and everything after it. The permit and PVT calls
        ' are still pending, and FindNoMore aborts them.
        If serviceFailure Then
            GoTo FindNoMore
        End If

        BuildLogString("Finished invoking the HHQueryWS web service", writeTimeStamp)

        'Invoke the ParkMagic REST API synchronously
        BuildLogString("Invoking the ParkMagic REST API synchronously", writeTimeStamp)
        ' "NOTFOUND" is the value InvokeParkMagic returns when the service reports no parking for
        ' the key. Starting with it lets a blank plate fall through to the barcode attempt below.
        ' Other possible returns are String.Empty when data was found, the service's own message
        ' for a reported error, and "EXCEPTION".
        Dim parkMagicResponse As String = "NOTFOUND"
        If Not String.IsNullOrEmpty(objRequest.Reg) Then
            parkMagicResponse = InvokeParkMagic(objRequest.Reg, getDataRes.attendantName, objRequest.Latitude, objRequest.Longitude)

            If serviceFailure Then
                GoTo FindNoMore
            End If
        Else
            BuildLogString("ParkMagic API, RegNumber is Blank", writeTimeStamp)
        End If
        ' The barcode is tried only when the plate lookup found nothing. For example, if plate
        ' "ABC" gives NOTFOUND and the barcode is "123", then "123" is sent as the userReference
        ' in a second request.
        If parkMagicResponse = "NOTFOUND" AndAlso Not String.IsNullOrEmpty(objRequest.ParkingBarcode) Then
            BuildLogString("ParkMagic API, data not found with RegNumber now trying with Barcode", writeTimeStamp)
            parkMagicResponse = InvokeParkMagic(objRequest.ParkingBarcode, getDataRes.attendantName, objRequest.Latitude, objRequest.Longitude)
        ElseIf parkMagicResponse = "NOTFOUND" AndAlso String.IsNullOrEmpty(objRequest.ParkingBarcode) Then
            BuildLogString("ParkMagic API, data not found with RegNumber and Barcode is also blank", writeTimeStamp)
        End If

        ' Catches a failure from the barcode request, which the check inside the plate branch does
        ' not cover.
        If serviceFailure Then
            GoTo FindNoMore
        End If

        'Wait until the asynchronous call to the Permit web service has returned
        Dim doneP = AsyncPermitResult.AsyncWaitHandle.WaitOne(15000, False)

        'Wait until the asynchronous call to the PVT web service has returned
        Dim doneV = AsyncPVTResult.AsyncWaitHandle.WaitOne(15000, False)

        Try
            If doneP Then
                'Call the End method
                permitRes = CheckPermits.EndHHGetPermitByReg(AsyncPermitResult)

                ' 700 means an error, 701 means permits were found and 702 means none were found.
                ' Any other code is handled like 702: permitResponse stays Nothing and no failure
                ' is set.
                If permitRes.response_code = 700 Then
                    'An error has occured in the web service
                    BuildLogString("Error in web service when searching permits", writeTimeStamp)
                    ProcessError("Permit")
                ElseIf permitRes.response_code = 701 Then
                    BuildLogString("Permits found, sending to decision making module ", writeTimeStamp)
                    permitResponse = permitRes.Permits
                ElseIf permitRes.response_code = 702 Then
                    BuildLogString("No Permits found relating to the vehicle plate details provided", writeTimeStamp)
                End If
            Else
                ' Abort cancels the still-pending request before the timeout is reported as a
                ' failure.
                CheckPermits.Abort()
                BuildLogString("Call to Permit web service has timed out", writeTimeStamp)
                ProcessError("Permit")
            End If
        Catch ex As Exception
            BuildLogString("Error invoking the Permit web service: " + ex.ToString(), writeTimeStamp)
            ProcessError("Permit", ex)
        End Try

        ' A permit failure stops the method before the PVT result is read, and FindNoMore then
        ' aborts the PVT call.
        If serviceFailure = True Then
            GoTo FindNoMore
        End If

        BuildLogString("Finished invoking the Permit web service", writeTimeStamp)

        Try
            If doneV Then
                'Call the End method
                pvtRes = CheckPVTs.EndHHgetPVTsByReg(AsyncPVTResult)

                ' The PVT codes differ from the permit codes: 120 means an error, 110 means found
                ' and 100 means none. Any other code leaves pvtResponse Nothing without a failure.
                If pvtRes.response_code = 120 Then
                    'An error has occured in the web service
                    BuildLogString("Error in web service when searching for PVTs", writeTimeStamp)
                    ProcessError("PVT")
                ElseIf pvtRes.response_code = 110 Then
                    BuildLogString("PVTs found, sending to decision making module ", writeTimeStamp)
                    pvtResponse = pvtRes.PVTs
                ElseIf pvtRes.response_code = 100 Then
                    BuildLogString("No PVTs found relating to the vehicle plate details provided", writeTimeStamp)
                End If
            Else
                CheckPVTs.Abort()
                BuildLogString("Call to PVT web service has timed out", writeTimeStamp)
                ProcessError("PVT")

            End If
        Catch ex As Exception
            BuildLogString("Error invoking the PVT web service: " + ex.ToString(), writeTimeStamp)
            ProcessError("PVT", ex)
        End Try

        If serviceFailure = True Then
            GoTo FindNoMore
        End If

        BuildLogString("Finished invoking the PVT web service", writeTimeStamp)

        ' On the success path both handles are closed here; on a failure path, FindNoMore closes
        ' them instead.
        AsyncPermitResult.AsyncWaitHandle.Close()
        AsyncPVTResult.AsyncWaitHandle.Close()
        BuildLogString("Organising data to be sent to decision making module", writeTimeStamp)

        'Organise the data from the web services and call the decision making library
        Dim HHRequest As New List(Of SqlParameter)()
        Dim wsPermitsCollection As New List(Of List(Of SqlParameter))()
        Dim wsPVTsCollection As New List(Of List(Of SqlParameter))()
        Dim wsPaymentsCollection As New List(Of List(Of SqlParameter))()
        Dim i As Int32 = 0

        'Create the handheld's request object
        HHRequest.Add(AddSqlParameter("@nvTicketNumber", SqlDbType.NVarChar, objRequest.TicketNumber))
        HHRequest.Add(AddSqlParameter("@nvReg", SqlDbType.NVarChar, objRequest.Reg))
        HHRequest.Add(AddSqlParameter("@intCountry", SqlDbType.Int, objRequest.VehicleCountry))
        HHRequest.Add(AddSqlParameter("@intCategory", SqlDbType.Int, objRequest.VehicleCategory))
        HHRequest.Add(AddSqlParameter("@intType", SqlDbType.Int, objRequest.VehicleType))
        HHRequest.Add(AddSqlParameter("@intMake", SqlDbType.Int, objRequest.Make))
        HHRequest.Add(AddSqlParameter("@intModel", SqlDbType.Int, objRequest.Model))
        HHRequest.Add(AddSqlParameter("@intColour", SqlDbType.Int, objRequest.Colour))
        HHRequest.Add(AddSqlParameter("@intContraventionCode", SqlDbType.Int, objRequest.ContraventionCode))
        HHRequest.Add(AddSqlParameter("@intLocation", SqlDbType.Int, objRequest.Location))
        HHRequest.Add(AddSqlParameter("@nvTariff", SqlDbType.NVarChar, objRequest.Tariff))
        HHRequest.Add(AddSqlParameter("@intAttendant", SqlDbType.Int, objRequest.Attendant))
        HHRequest.Add(AddSqlParameter("@nvHandheld", SqlDbType.NVarChar, objRequest.Handheld))
        HHRequest.Add(AddSqlParameter("@nvSoftwareVersion", SqlDbType.NVarChar, objRequest.SoftwareVersion))
        HHRequest.Add(AddSqlParameter("@nvUserType", SqlDbType.NVarChar, objRequest.UserType))
        HHRequest.Add(AddSqlParameter("@intOrganisationID", SqlDbType.Int, objRequest.OrganisationID))
        HHRequest.Add(AddSqlParameter("@nvLocale", SqlDbType.NVarChar, objRequest.Locale))
        HHRequest.Add(AddSqlParameter("@dtHHDateTime", SqlDbType.DateTime, objRequest.hhDateTime))
        HHRequest.Add(AddSqlParameter("@flLatitude", SqlDbType.Float, objRequest.Latitude))
        HHRequest.Add(AddSqlParameter("@flLongitude", SqlDbType.Float, objRequest.Longitude))
        HHRequest.Add(AddSqlParameter("@intFixType", SqlDbType.Int, objRequest.FixType))
        HHRequest.Add(AddSqlParameter("@intSatsCount", SqlDbType.Int, objRequest.SatsCount))
        HHRequest.Add(AddSqlParameter("@intSatsUsed", SqlDbType.Int, objRequest.SatsUsed))
        HHRequest.Add(AddSqlParameter("@flSpeed", SqlDbType.Float, objRequest.Speed))
        HHRequest.Add(AddSqlParameter("@intHeading", SqlDbType.Int, objRequest.Heading))
        HHRequest.Add(AddSqlParameter("@intPDop", SqlDbType.Int, objRequest.PDop))
        HHRequest.Add(AddSqlParameter("@intVDop", SqlDbType.Int, objRequest.VDop))
        HHRequest.Add(AddSqlParameter("@intHDop", SqlDbType.Int, objRequest.HDop))
        ' These five lookup values are sent only when HHQueryWS returned "Success" with a
        ' non-empty country; otherwise each one is DBNull. All five test the country field, so a
        ' reply with a country but an empty category still sends the category exactly as returned.
        HHRequest.Add(AddSqlParameter("@nvCountry", SqlDbType.NVarChar, IIf(getDataRes IsNot Nothing AndAlso getDataRes.statusMessage = "Success" AndAlso Not String.IsNullOrEmpty(getDataRes.country), getDataRes.country, DBNull.Value)))
        HHRequest.Add(AddSqlParameter("@nvCategory", SqlDbType.NVarChar, IIf(getDataRes IsNot Nothing AndAlso getDataRes.statusMessage = "Success" AndAlso Not String.IsNullOrEmpty(getDataRes.country), getDataRes.category, DBNull.Value)))
        HHRequest.Add(AddSqlParameter("@nvType", SqlDbType.NVarChar, IIf(getDataRes IsNot Nothing AndAlso getDataRes.statusMessage = "Success" AndAlso Not String.IsNullOrEmpty(getDataRes.country), getDataRes.type, DBNull.Value)))
        HHRequest.Add(AddSqlParameter("@nvPermitZone", SqlDbType.NVarChar, IIf(getDataRes IsNot Nothing AndAlso getDataRes.statusMessage = "Success" AndAlso Not String.IsNullOrEmpty(getDataRes.country), getDataRes.permitZone, DBNull.Value)))
        HHRequest.Add(AddSqlParameter("@nvLocationName", SqlDbType.NVarChar, IIf(getDataRes IsNot Nothing AndAlso getDataRes.statusMessage = "Success" AndAlso Not String.IsNullOrEmpty(getDataRes.country), getDataRes.locationName, DBNull.Value)))

        'Add the permit data returned from the web service
        If (Not permitResponse Is Nothing) Then
            Dim permitLen As Int32 = permitResponse.Length

            i = 0
            While i < permitLen
                Dim permitRecord As New List(Of SqlParameter)()
                permitRecord.Add(AddSqlParameter("@nvPermitNumber", SqlDbType.NVarChar, permitResponse(i).permitNumber))
                permitRecord.Add(AddSqlParameter("@nvPermitType", SqlDbType.NVarChar, permitResponse(i).permitType))
                permitRecord.Add(AddSqlParameter("@dtDateIssued", SqlDbType.DateTime, permitResponse(i).dateIssued))
                permitRecord.Add(AddSqlParameter("@dtDateValidUntil", SqlDbType.DateTime, permitResponse(i).dateValidUntil))
                permitRecord.Add(AddSqlParameter("@nvStage", SqlDbType.NVarChar, permitResponse(i).stage))
                permitRecord.Add(AddSqlParameter("@intStageID", SqlDbType.Int, permitResponse(i).stageID))
                permitRecord.Add(AddSqlParameter("@nvZone", SqlDbType.NVarChar, permitResponse(i).zone))
                permitRecord.Add(AddSqlParameter("@decRenewalFees", SqlDbType.Decimal, permitResponse(i).renewalFees))
                permitRecord.Add(AddSqlParameter("@bitRenewable", SqlDbType.Bit, permitResponse(i).renewable))
                permitRecord.Add(AddSqlParameter("@intGracePeriod", SqlDbType.Bit, permitResponse(i).gracePeriod))

                i += 1
                wsPermitsCollection.Add(permitRecord)
            End While
        End If

        'Add the PVT data returned from the web service
        If (Not pvtResponse Is Nothing) Then
            Dim pvtLen As Int32 = pvtResponse.Length

            i = 0
            While i < pvtLen
                Dim pvtRecord As New List(Of SqlParameter)()
                pvtRecord.Add(AddSqlParameter("@nvPvtNumber", SqlDbType.NVarChar, pvtResponse(i).pvtNumber))
                pvtRecord.Add(AddSqlParameter("@dtDateIssued", SqlDbType.DateTime, pvtResponse(i).issueDate))
                pvtRecord.Add(AddSqlParameter("@nvStage", SqlDbType.NVarChar, pvtResponse(i).stage))
                pvtRecord.Add(AddSqlParameter("@intStageID", SqlDbType.Int, pvtResponse(i).stageID))
                pvtRecord.Add(AddSqlParameter("@nvCountry", SqlDbType.NVarChar, pvtResponse(i).vehicleCountry))
                pvtRecord.Add(AddSqlParameter("@nvCategory", SqlDbType.NVarChar, pvtResponse(i).vehicleCategory))
                pvtRecord.Add(AddSqlParameter("@nvType", SqlDbType.NVarChar, pvtResponse(i).vehicleType))
                pvtRecord.Add(AddSqlParameter("@nvReg", SqlDbType.NVarChar, pvtResponse(i).plateNumber))
                pvtRecord.Add(AddSqlParameter("@nvLocation", SqlDbType.NVarChar, pvtResponse(i).location))
                pvtRecord.Add(AddSqlParameter("@decAmount", SqlDbType.Decimal, pvtResponse(i).amount))
                pvtRecord.Add(AddSqlParameter("@bitCanBePaid", SqlDbType.Bit, pvtResponse(i).canBePaid))

                i += 1
                wsPVTsCollection.Add(pvtRecord)
            End While
        End If

        'Populate the wsPayments list with Park Magic API data
        If Not Me.parkMagicData Is Nothing Then
            Dim xmlDoc As XmlDocument = New XmlDocument()
            ' A null resolver stops the parser from fetching any external DTD or entity named in
            ' the reply.
            xmlDoc.XmlResolver = Nothing
            Dim nsMgr As XmlNamespaceManager = New XmlNamespaceManager(xmlDoc.NameTable)
            xmlDoc.LoadXml(Me.parkMagicData)

            ' These are the same three prefixes and namespaces used by the XPath in
            ' InvokeParkMagic. Both places must agree with the element namespaces of the reply.
            nsMgr.AddNamespace("root", "http://schemas.datacontract.org/2004/07/UCI.Models.ViewModels.Parking")
            nsMgr.AddNamespace("d2p1", "http://schemas.datacontract.org/2004/07/UCI.Models.DataModels")
            nsMgr.AddNamespace("d2p2", "http://schemas.datacontract.org/2004/07/UCI.Models.Parking")

            ' Only a success text of exactly "true" adds payment records. Any other value leaves
            ' wsPaymentsCollection empty.
            Dim xNode As XmlNode = xmlDoc.DocumentElement.SelectSingleNode("//root:ParkedUsers/root:status/d2p1:success", nsMgr)

            If xNode.InnerText = "true" Then
                Dim xNodeList As XmlNodeList = xmlDoc.SelectNodes("//root:ParkedUsers/root:parked/d2p2:ParkedUserDetails", nsMgr)

                ' Each ParkedUserDetails element becomes one payment record with plate, expiry,
                ' zone and tariff.
                For Each xParkedUser As XmlNode In xNodeList
                    Dim wsPaymentRecord As New List(Of SqlParameter)

                    ' The indexer matches the child by its qualified name as written in the reply,
                    ' not through nsMgr. This lookup depends on the reply using the "d2p1" prefix
                    ' itself.
                    Dim regiNumber As String = xParkedUser("d2p1:userReference").InnerText
                    wsPaymentRecord.Add(AddSqlParameter("@nvPlateNumber", SqlDbType.NVarChar, regiNumber))

                    ' The expiry text must be day before month, 24-hour time, with seconds. Any
                    ' other layout makes ParseExact throw a FormatException.
                    Dim expiryTime As DateTime = DateTime.ParseExact(xParkedUser("d2p1:expiryTime").InnerText, "dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)
                    wsPaymentRecord.Add(AddSqlParameter("@nvExpiryTime", SqlDbType.DateTime, expiryTime))

                    Dim zoneNumber As String = xParkedUser("d2p1:zoneName").InnerText
                    wsPaymentRecord.Add(AddSqlParameter("@nvZoneName", SqlDbType.NVarChar, zoneNumber))
                    ' The tariff for a payment is the zone name with "M" in front; for example,
                    ' zone "12" gives tariff "M12".
                    wsPaymentRecord.Add(AddSqlParameter("@nvTariff", SqlDbType.NVarChar, "M" & zoneNumber))
                    wsPaymentsCollection.Add(wsPaymentRecord)
                Next
            End If
        End If


        'Now call the Decision Library
        BuildLogString("Invoking the Decision making module", writeTimeStamp)
        Dim decisionMaker As DecisionLibrary.Welsanex.DecisionLibrary.DecisionMaker = Nothing
        Dim decisionResult As New DecisionLibrary.Welsanex.DecisionLibrary.DecisionResult()
        Try
            ' The inputs are set on the object returned by Clone, not on the instance stored in
            ' Application state, which every call reads.
            decisionMaker = CType(Application("DecisionMaker"), DecisionLibrary.Welsanex.DecisionLibrary.DecisionMaker).Clone()
            decisionMaker.HhRequest = HHRequest
            decisionMaker.WsPermits = wsPermitsCollection
            decisionMaker.WsPVTs = wsPVTsCollection
            decisionMaker.WsPayments = wsPaymentsCollection
            decisionResult = decisionMaker.Evaluate()

        Catch e As Exception
            ProcessError("DecisionMaker", e)
            BuildLogString("Data returned from decision library... ActionToTake:" + decisionResult.actionToTake + _
                ", IssueTicket:" + (Not decisionResult.validPayment).ToString() + _
                ", ContraventionCode:" + decisionResult.contraventionCode.ToString() + _
                ", ObservedMinutes:" + decisionResult.observedMinutes.ToString() + _
                ", SummaryInfo:" + Replace(decisionResult.summaryInfo, vbCrLf, "") + _
                ", DetailedInfo:" + Replace(decisionResult.detailedInfo, vbCrLf, ""), writeTimeStamp)
        End Try

        ' On a decision failure the response keeps the values written by ProcessError, not those
        ' of the default decisionResult.
        If serviceFailure Then
            GoTo FindNoMore
        End If

        BuildLogString("Data returned from decision library... ActionToTake:" + decisionResult.actionToTake + _
            ", IssueTicket:" + (Not decisionResult.validPayment).ToString() + _
            ", ContraventionCode:" + decisionResult.contraventionCode.ToString() + _
            ", ObservedMinutes:" + decisionResult.observedMinutes.ToString() + _
            ", SummaryInfo:" + Replace(decisionResult.summaryInfo, vbCrLf, "") + _
            ", DetailedInfo:" + Replace(decisionResult.detailedInfo, vbCrLf, ""), writeTimeStamp)
        BuildLogString("Finished invoking the Decision making module", writeTimeStamp)

        BuildLogString("Preparing the CheckVehicleStatus web service response", writeTimeStamp)

        objResponse.ActionToTake = decisionResult.actionToTake
        ' IssueTicket is the inverse of validPayment: a valid payment means the handheld is told
        ' not to issue a ticket.
        objResponse.IssueTicket = Not decisionResult.validPayment
        objResponse.ContraventionCode = decisionResult.contraventionCode
        objResponse.ObservedMinutes = decisionResult.observedMinutes
        objResponse.SummaryInfo = decisionResult.summaryInfo
        objResponse.DetailedInfo = decisionResult.detailedInfo

        BuildLogString("Completed CheckVehicleStatus web service response. Finished call to CheckVehicleStatus web method", writeTimeStamp)

FindNoMore:
        ' A failure can come before the permit and PVT calls are ended: abort them and free their
        ' wait handles.
        If serviceFailure Then
            ' Runs only after a failure. Depending on where the failure happened, one or both
            ' calls may still be pending.
            CType(AsyncPermitResult, WebClientAsyncResult).Abort()
            CType(AsyncPVTResult, WebClientAsyncResult).Abort()
            AsyncPermitResult.AsyncWaitHandle.Close()
            AsyncPVTResult.AsyncWaitHandle.Close()
        End If
        ' A separator without a timestamp marks the end of this call's block in the shared log
        ' file.
        BuildLogString("----------------", False)
        ' Appending the whole block in one write keeps each call's lines together in the file,
        ' even when calls run at the same time.
        SyncLock logFileLock
            tw = New StreamWriter(logFileName, True)
            Try
                tw = TextWriter.Synchronized(tw)
                tw.WriteLine(logString)
            Finally
                tw.Close()
            End Try
        End SyncLock
        tw = Nothing

        Return objResponse

    End Function

    ''' <summary>
    ''' Builds a typed parameter with no size set. The value is stored exactly as given, including
    ''' Nothing or DBNull.Value.
    ''' </summary>
    Private Function AddSqlParameter(ByVal name As String, ByVal dbType As SqlDbType, ByVal value As Object) As SqlParameter
        Dim parameter As New SqlParameter(name, dbType)
        parameter.Value = value
        Return parameter
    End Function

    ''' <summary>
    ''' Turns any failure into a response: reads a failure message by locale from
    ''' GTKT_SP_GetFailureMessage, forces IssueTicket to False, echoes the request's contravention
    ''' code, logs the service name and exception text, and sets serviceFailure. If it runs more
    ''' than once in a call, the later message overwrites the earlier one.
    ''' </summary>
    Private Sub ProcessError(ByVal serviceName As String, Optional ByVal exception As System.Exception = Nothing, Optional ByVal reason As String = Nothing)
        Dim parameters(0) As SqlParameter

        parameters(0) = New SqlParameter("@nvLocale", SqlDbType.NVarChar)
        parameters(0).Value = Me.hhLocale

        Dim dataReader As SqlDataReader = SqlHelper.ExecuteReader(Me.decisionLibraryConnString, "GTKT_SP_GetFailureMessage", parameters)

        ' Only the first row is read. With no rows, ActionToTake, SummaryInfo and DetailedInfo
        ' keep whatever they held before.
        If dataReader.HasRows() Then
            dataReader.Read()
            objResponse.ActionToTake = dataReader("ActionToTake")
            objResponse.SummaryInfo = dataReader("SummaryInfo")
            objResponse.DetailedInfo = dataReader("DetailedInfo")
        End If
        dataReader.Close()

        ' On every failure the handheld is told not to issue a ticket, whatever the decision
        ' library might have said.
        objResponse.IssueTicket = False
        objResponse.ContraventionCode = contraCode

        ' With no exception, for example after a timeout or an error code, the log line ends right
        ' after the colon.
        Dim errorMessage As String = If(Not exception Is Nothing, exception.ToString(), "")

        Dim strOutput As String = "The call to the " + serviceName + " service has failed: " + errorMessage

        BuildLogString(strOutput, writeTimeStamp)

        serviceFailure = True
    End Sub

    ''' <summary>
    ''' Sends a ParkingEnforcementRequest as XML by POST, with the key (plate or barcode) as
    ''' userReference and the attendant name as wardenID, and keeps the raw reply in parkMagicData.
    ''' It returns "NOTFOUND" for the two no-parking messages, String.Empty when data was found, the
    ''' service's message for any other reported error, and "EXCEPTION" when something throws.
    ''' ProcessError is called only in the last two cases.
    ''' </summary>
    Private Function InvokeParkMagic(ByVal param As String, ByVal wardenID As String, ByVal latitude As Double, ByVal longitude As Double) As String
        'create the web request to the invoke the ParkMagic service 
        Dim parkMagicUrl As String = Application("parkMagicUrl")
        CheckParkMagic = DirectCast(WebRequest.Create(parkMagicUrl), HttpWebRequest)

        'add parameters to the web request's header and set request method and content type
        Dim user As String = Application("parkMagicUsername")
        Dim pass As String = Application("parkMagicPassword")
        ' Basic authentication: "user:pass" is encoded as ASCII, converted to Base64, and sent as
        ' "Basic " followed by that text in the Authorization header.
        Dim mergedCredentials As String = String.Format("{0}:{1}", user, pass)
        Dim byteCredentials As Byte() = System.Text.Encoding.ASCII.GetBytes(mergedCredentials)
        Dim base64Credentials As String = Convert.ToBase64String(byteCredentials)
        Dim authHeader As String = String.Format("{0} {1}", "Basic", base64Credentials)

        CheckParkMagic.Headers.Add(HttpRequestHeader.Authorization, authHeader)
        CheckParkMagic.Accept = "application/xml"

        ' Cleared before the request so that a call failing early leaves no earlier reply for
        ' CheckVehicleStatus to parse.
        parkMagicData = Nothing

        Try
            'XML document object
            Dim parkMagicXmlDoc As New XmlDocument()
            Dim rootElement As XmlElement = parkMagicXmlDoc.CreateElement("ParkingEnforcementRequest")
            rootElement.SetAttribute("xmlns", "http://schemas.datacontract.org/2004/07/UCI.Models.Parking")
            rootElement.SetAttribute("xmlns:i", "http://www.w3.org/2001/XMLSchema-instance")
            parkMagicXmlDoc.AppendChild(rootElement)

            ' A zero in either coordinate counts as no fix, and the location element is then left
            ' out of the request.
            If latitude <> 0 AndAlso longitude <> 0 Then
                Dim locationElement As XmlElement = parkMagicXmlDoc.CreateElement("location")

                Dim gpsLatitudeelement As XmlElement = parkMagicXmlDoc.CreateElement("latitude")
                gpsLatitudeelement.InnerText = latitude.ToString()
                locationElement.AppendChild(gpsLatitudeelement)

                Dim gpsLongitudeelement As XmlElement = parkMagicXmlDoc.CreateElement("longitude")
                gpsLongitudeelement.InnerText = longitude.ToString()
                locationElement.AppendChild(gpsLongitudeelement)

                rootElement.AppendChild(locationElement)
            End If

            Dim userReferenceElement As XmlElement = parkMagicXmlDoc.CreateElement("userReference")
            userReferenceElement.InnerText = param
            rootElement.AppendChild(userReferenceElement)

            Dim wardenIDElement As XmlElement = parkMagicXmlDoc.CreateElement("wardenID")
            wardenIDElement.InnerText = wardenID
            rootElement.AppendChild(wardenIDElement)
            ' Only the root element's markup is sent, with no XML declaration. The same text is
            ' logged without a timestamp.
            Dim callToSend As String = parkMagicXmlDoc.DocumentElement.OuterXml
            BuildLogString(callToSend, False)

            ' Encode the operation's string into a sequence of bytes.
            Dim requestBytes As Byte() = System.Text.Encoding.UTF8.GetBytes(callToSend)

            CheckParkMagic.Method = "POST"
            CheckParkMagic.ContentType = "application/xml"

            ' Get a request stream and write the request bytes into the stream.
            Using parkMagicwebServiceStream As System.IO.Stream = CheckParkMagic.GetRequestStream()
                parkMagicwebServiceStream.Write(requestBytes, 0, requestBytes.Length)
                parkMagicwebServiceStream.Flush()
            End Using

            'read the response
            Using parkMagicaResp As HttpWebResponse = CType(CheckParkMagic.GetResponse(), HttpWebResponse),
                    parkMagicWebReader As New IO.StreamReader(parkMagicaResp.GetResponseStream())
                parkMagicData = parkMagicWebReader.ReadToEnd()
            End Using

            Dim xmlDoc As XmlDocument = New XmlDocument()
            xmlDoc.XmlResolver = Nothing
            Dim nsMgr As XmlNamespaceManager = New XmlNamespaceManager(xmlDoc.NameTable)
            xmlDoc.LoadXml(parkMagicData)

            nsMgr.AddNamespace("root", "http://schemas.datacontract.org/2004/07/UCI.Models.ViewModels.Parking")
            nsMgr.AddNamespace("d2p1", "http://schemas.datacontract.org/2004/07/UCI.Models.DataModels")
            nsMgr.AddNamespace("d2p2", "http://schemas.datacontract.org/2004/07/UCI.Models.Parking")

            Dim xNode As XmlNode = xmlDoc.DocumentElement.SelectSingleNode("//root:ParkedUsers/root:status/d2p1:success", nsMgr)

            ' Only an explicit "false" is examined here. Any other success text is treated as data
            ' found, and the method returns String.Empty.
            If xNode.InnerText = "false" Then
                Dim xResponseNode As XmlNode = xmlDoc.SelectSingleNode("//root:ParkedUsers/root:status/d2p1:response", nsMgr)
                ' These two exact messages mean no parking record was found and are not failures.
                ' Any other message text is reported through ProcessError.
                If xResponseNode.InnerText = "No information found. User is not parked in this area." OrElse xResponseNode.InnerText = "User not found." Then
                    BuildLogString("ParkMagic API, no data found for '" & param & "'", writeTimeStamp)
                    Return "NOTFOUND"
                Else
                    BuildLogString("ParkMagic API return erorr, " & xResponseNode.InnerText, writeTimeStamp)
                    ProcessError("ParkMagic", Nothing, xResponseNode.InnerText)
                    Return xResponseNode.InnerText
                End If
            End If

            BuildLogString("ParkMagic API returned data for '" & param & "'", writeTimeStamp)
            ' An empty string tells the caller data was found. parkMagicData still holds the reply
            ' for CheckVehicleStatus to turn into payment records.
            Return String.Empty
        Catch ex As Exception
            BuildLogString("Error invoking the ParkMagic API: " + ex.ToString(), writeTimeStamp)
            ProcessError("ParkMagic", ex)
            ' Any exception, whether from the request, the XML parsing or the reply checks, ends
            ' up here.
            Return "EXCEPTION"
        End Try
    End Function

    ''' <summary>
    ''' Adds one line to logString only when debugOn is True. Each line starts with
    ''' serviceRevisionNumber, and with a timestamp it looks like "&lt;revision&gt; : &lt;short
    ''' date&gt; &lt;short time&gt;   text". The parameter hides the field of the same name, so
    ''' callers pass the field in explicitly when they want a timestamp.
    ''' </summary>
    Private Sub BuildLogString(ByVal STR As String, Optional ByVal writeTimeStamp As Boolean = False)

        If Me.debugOn Then
            Try
                If writeTimeStamp = True Then
                    Me.logString = Me.logString & Me.serviceRevisionNumber & " : " & Date.Now().ToShortDateString & " " & Date.Now().ToShortTimeString & "   " & STR & vbNewLine
                Else
                    Me.logString = Me.logString & Me.serviceRevisionNumber & " : " & STR & vbNewLine
                End If
            Catch ex As Exception

            End Try
        End If
    End Sub

End Class
