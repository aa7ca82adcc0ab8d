Imports Xunit

''' <summary>
''' Checks vehicles as a handheld does, by SOAP POSTs to the service that ./start runs with the
''' stand-ins and their data in stubs/Data.xml.
''' </summary>
Public Class VehicleCheckTests
    ''' <summary>
    ''' Posts one CheckVehicleStatus SOAP request to the service on port 8380, which must already be
    ''' running. Every leaf element of the answer becomes an entry keyed by its local name, so an
    ''' element the answer omits is just absent, and two leaves with one name would make
    ''' ToDictionary throw.
    ''' </summary>
    Private Function Check(ByVal reg As String, Optional ByVal attendant As Integer = 5, Optional ByVal location As Integer = 10,
                           Optional ByVal tariff As String = "M12", Optional ByVal locale As String = "en", Optional ByVal barcode As String = "",
                           Optional ByVal hhDateTime As String = "2026-12-16T12:00:00") As Dictionary(Of String, String)
        ' Fields the envelope omits, such as Handheld and UserType, reach the service with their
        ' default values.
        Dim envelope = <soap:Envelope xmlns:soap="http://schemas.xmlsoap.org/soap/envelope/">
                           <soap:Body>
                               <CheckVehicleStatus xmlns="http://gticket.welsanex.ie/">
                                   <objRequest>
                                       <TicketNumber>T100</TicketNumber><Reg><%= reg %></Reg><VehicleCountry>1</VehicleCountry>
                                       <VehicleCategory>1</VehicleCategory><VehicleType>3</VehicleType><ContraventionCode>42</ContraventionCode>
                                       <Location><%= location %></Location><Tariff><%= tariff %></Tariff><Attendant><%= attendant %></Attendant>
                                       <Locale><%= locale %></Locale><hhDateTime><%= hhDateTime %></hhDateTime>
                                       <Latitude>53.35</Latitude><Longitude>-6.26</Longitude><ParkingBarcode><%= barcode %></ParkingBarcode>
                                   </objRequest>
                               </CheckVehicleStatus>
                           </soap:Body>
                       </soap:Envelope>
        Using client As New Net.WebClient()
            client.Encoding = Text.Encoding.UTF8
            client.Headers("Content-Type") = "text/xml; charset=utf-8"
            ' ASMX picks the method from this quoted SOAPAction. An HTTP error answer makes
            ' UploadString throw a WebException.
            client.Headers("SOAPAction") = """http://gticket.welsanex.ie/CheckVehicleStatus"""
            Dim answer = XElement.Parse(client.UploadString("http://127.0.0.1:8380/VehicleCheck.asmx", envelope.ToString()))
            Return answer.Descendants().Where(Function(e) Not e.HasElements).ToDictionary(Function(e) e.Name.LocalName, Function(e) e.Value)
        End Using
    End Function

    <Fact>
    Public Sub VehicleWithValidPermitIsNotTicketed()
        Dim answer = Check("11D1001")
        Assert.Equal("false", answer("IssueTicket"))
        ' The summary names the permit, not a payment, because Evaluate lets the first valid
        ' permit set summaryInfo.
        Assert.Equal("Valid permit P1001", answer("SummaryInfo"))
    End Sub

    <Fact>
    Public Sub VehicleWithPermitForAnotherZoneIsTicketedWithItsOpenPVTs()
        ' The test name says this plate's permit is for another zone. ContraventionCode 42 comes
        ' back from the request, and only the open PVT shows in the details.
        Dim answer = Check("11D1002")
        Assert.Equal("true", answer("IssueTicket"))
        Assert.Equal("42", answer("ContraventionCode"))
        Assert.Contains("PVT T2001", answer("DetailedInfo"))
        Assert.DoesNotContain("T2000", answer("DetailedInfo"))
    End Sub

    <Fact>
    Public Sub FailureAnswersTheMessageOfTheHandheldsLocale()
        ' Attendant 6 is no ParkMagic warden, so the payment lookup fails.
        Dim answer = Check("11D1001", attendant:=6, locale:="ga")
        ' A failed lookup still answers no ticket. It keeps the request's contravention code and
        ' gives its texts in the request's Locale.
        Assert.Equal("false", answer("IssueTicket"))
        Assert.Equal("42", answer("ContraventionCode"))
        Assert.Equal("Seiceáil an fheithicil de láimh", answer("ActionToTake"))
        Assert.Equal("Níorbh fhéidir an fheithicil a sheiceáil.", answer("SummaryInfo"))
    End Sub

    <Fact>
    Public Sub EachCallAppendsItsBlockToTheLog()
        ' The log path is relative to the test binary's folder: two levels up, then run. Moving
        ' the build output breaks this test.
        Dim log = IO.Path.Combine(AppContext.BaseDirectory, "..", "..", "run", "VehicleCheck.log")
        ' Only text written after this length is checked, so earlier runs do not count. Calls made
        ' at the same moment from elsewhere could still land in the block.
        Dim before = If(IO.File.Exists(log), IO.File.ReadAllText(log).Length, 0)
        Check("11D1003")
        Dim block = IO.File.ReadAllText(log).Substring(before)
        Assert.Contains("PlateNo:11D1003", block)
        Assert.Contains("ParkMagic API returned data for '11D1003'", block)
        Dim lines = block.Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
        Assert.All(lines, Sub(line) Assert.StartsWith("1.0 : ", line))
        Assert.Equal("1.0 : ----------------", lines.Last())
    End Sub

    <Fact>
    Public Sub ConcurrentCallsAreAllAnswered()
        ' WebClient allows few connections per host by default, so the limit is raised to let all
        ' 20 callers post at once.
        Net.ServicePointManager.FindServicePoint(New Uri("http://127.0.0.1:8380/")).ConnectionLimit = 20
        Dim failures As New Concurrent.ConcurrentBag(Of String)
        ' 20 threads each make 10 calls, 200 in all. Only WebExceptions are collected, and any
        ' other exception is not caught here.
        Dim callers = Enumerable.Range(0, 20).Select(Function(caller) New Threading.Thread(
            Sub()
                For i = 1 To 10
                    Try
                        Check("11D1002")
                    Catch ex As Net.WebException
                        failures.Add(ex.Message)
                    End Try
                Next
            End Sub)).ToList()
        callers.ForEach(Sub(caller) caller.Start())
        callers.ForEach(Sub(caller) caller.Join())
        Assert.Empty(failures)
    End Sub

    ''' <summary>
    ''' The tariff row pair shows that payments match on tariff, so M13 misses 11D1003's payment.
    ''' The 180 row follows from Evaluate's Floor: 12:00 minus 180 minutes puts 11D1004's latest
    ''' expired M12 payment at 09:00.
    ''' </summary>
    <Theory>
    <InlineData("11D1001", "M12", "2027-01-05T12:00:00", "true", "0")>
    <InlineData("11D1003", "M12", "2026-12-16T12:00:00", "false", "0")>
    <InlineData("11D1003", "M13", "2026-12-16T12:00:00", "true", "0")>
    <InlineData("11D1004", "M12", "2026-12-16T12:00:00", "true", "180")>
    Public Sub DecisionRules(ByVal reg As String, ByVal tariff As String, ByVal hhDateTime As String, ByVal issueTicket As String, ByVal observedMinutes As String)
        Dim answer = Check(reg, tariff:=tariff, hhDateTime:=hhDateTime)
        Assert.Equal(issueTicket, answer("IssueTicket"))
        Assert.Equal(observedMinutes, answer("ObservedMinutes"))
    End Sub

    <Theory>
    <InlineData("11D1005")>
    <InlineData("")>
    Public Sub BarcodeIsLookedUpWhenThePlateIsNotFoundOrBlank(ByVal reg As String)
        ' Both a plate with no records and a blank plate are expected to reach the payment kept
        ' for 11D9005 through barcode BC1005.
        Dim answer = Check(reg, barcode:="BC1005")
        Assert.Equal("false", answer("IssueTicket"))
        Assert.Contains("Payment for 11D9005", answer("DetailedInfo"))
    End Sub

    <Theory>
    <InlineData("ERR700")>
    <InlineData("ERR120")>
    Public Sub ServiceErrorCodeAnswersTheFailureMessage(ByVal reg As String)
        ' Each plate is expected to make one lookup answer its failure code, which gives the
        ' English manual-check text.
        Dim answer = Check(reg)
        Assert.Equal("false", answer("IssueTicket"))
        Assert.Equal("Check the vehicle manually", answer("ActionToTake"))
    End Sub

    <Fact>
    Public Sub LocaleWithNoMessageLeavesTheMessageEmpty()
        ' Attendant 6 makes the lookup fail again. The fr locale has no text, so ActionToTake is
        ' left out of the answer and the key is missing rather than empty.
        Dim answer = Check("11D1001", attendant:=6, locale:="fr")
        Assert.Equal("false", answer("IssueTicket"))
        Assert.False(answer.ContainsKey("ActionToTake"))
    End Sub
End Class
