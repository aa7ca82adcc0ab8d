Namespace DecisionLibrary.Welsanex.DecisionLibrary

    ''' <summary>
    ''' Evaluate fills this. validPayment decides actionToTake, and observedMinutes stays 0 unless
    ''' nothing valid was found but an expired payment with the same tariff was.
    ''' </summary>
    Public Class DecisionResult
        Public actionToTake, summaryInfo, detailedInfo As String
        Public validPayment As Boolean
        Public contraventionCode, observedMinutes As Integer
    End Class

    ''' <summary>
    ''' Decides whether a ticket is to be issued from the handheld's request and the permits, PVTs and
    ''' payments found for the vehicle, each given as parameters named as CheckVehicleStatus names them.
    ''' </summary>
    Public Class DecisionMaker
        ''' <summary>
        ''' Each inner list is one record of SqlParameters. Values turns it into a map keyed by
        ''' parameter name, so a name used twice in one record makes ToDictionary throw, and a name
        ''' read below but absent throws KeyNotFoundException.
        ''' </summary>
        Public HhRequest As List(Of SqlClient.SqlParameter)
        ''' <summary>
        ''' Empty lists only add nothing to the details, but a list left Nothing makes Evaluate
        ''' throw when it calls Select on it.
        ''' </summary>
        Public WsPermits, WsPVTs, WsPayments As List(Of List(Of SqlClient.SqlParameter))

        ''' <summary>
        ''' MemberwiseClone copies only the references to the four lists. Giving the clone new lists
        ''' leaves the original alone, but adding to a shared list changes both.
        ''' </summary>
        Public Function Clone() As DecisionMaker
            Return CType(MemberwiseClone(), DecisionMaker)
        End Function

        Public Function Evaluate() As DecisionResult
            Dim request = Values(HhRequest)
            ' The dictionary values are Objects, so this assignment and the comparisons below rely
            ' on late-bound conversion. A DBNull or text that will not convert throws.
            Dim hhDateTime As DateTime = request("@dtHHDateTime")
            Dim result As New DecisionResult With {.contraventionCode = request("@intContraventionCode")}
            Dim details As New System.Text.StringBuilder()
            ' MinValue marks that no expired payment with the same tariff has been seen yet. It is
            ' tested again before observedMinutes is set.
            Dim lastExpiry As DateTime = DateTime.MinValue

            For Each permit In WsPermits.Select(AddressOf Values)
                details.Append("Permit " & permit("@nvPermitNumber") & " (" & permit("@nvPermitType") & "), zone " & permit("@nvZone") &
                               ", valid " & permit("@dtDateIssued") & " to " & permit("@dtDateValidUntil") & ", " & permit("@nvStage") & vbCrLf)
                ' A permit counts when the handheld time is within its dates, both ends inclusive,
                ' and its zone equals the request's permit zone. Shared Equals compares the
                ' values, and two Nothing zones match. Only the first such permit sets
                ' summaryInfo, but every permit is written to the details.
                If Not result.validPayment AndAlso hhDateTime >= permit("@dtDateIssued") AndAlso hhDateTime <= permit("@dtDateValidUntil") AndAlso
                        Equals(permit("@nvZone"), request("@nvPermitZone")) Then
                    result.validPayment = True
                    result.summaryInfo = "Valid permit " & permit("@nvPermitNumber")
                End If
            Next
            ' PVTs only add lines to the details and never change the decision.
            For Each pvt In WsPVTs.Select(AddressOf Values)
                details.Append("PVT " & pvt("@nvPvtNumber") & " issued " & pvt("@dtDateIssued") & " at " & pvt("@nvLocation") &
                               ", " & pvt("@nvStage") & ", amount " & pvt("@decAmount") & vbCrLf)
            Next
            For Each payment In WsPayments.Select(AddressOf Values)
                details.Append("Payment for " & payment("@nvPlateNumber") & ", zone " & payment("@nvZoneName") & ", expires " & payment("@nvExpiryTime") & vbCrLf)
                ' Payments are matched on tariff alone, not zone. An in-date payment keeps a
                ' permit's summary if a permit already set it.
                If Equals(payment("@nvTariff"), request("@nvTariff")) Then
                    ' The comparison is strict, so a payment expiring exactly at the handheld time
                    ' counts as expired.
                    If payment("@nvExpiryTime") > hhDateTime Then
                        If Not result.validPayment Then result.summaryInfo = "Valid payment in zone " & payment("@nvZoneName") & " until " & payment("@nvExpiryTime")
                        result.validPayment = True
                    ElseIf payment("@nvExpiryTime") > lastExpiry Then
                        lastExpiry = payment("@nvExpiryTime")
                    End If
                End If
            Next

            If result.validPayment Then
                result.actionToTake = "Do not issue a ticket"
            Else
                result.actionToTake = "Issue a ticket"
                result.summaryInfo = "No valid permit or payment found"
                ' For example, a handheld time of 12:00 and a latest expiry of 09:00 give 180.
                ' Floor drops part minutes, so an expiry of 09:00:30 gives 179.
                If lastExpiry > DateTime.MinValue Then result.observedMinutes = CInt(Math.Floor((hhDateTime - lastExpiry).TotalMinutes))
            End If
            result.detailedInfo = details.ToString()
            Return result
        End Function

        Private Shared Function Values(ByVal parameters As List(Of SqlClient.SqlParameter)) As Dictionary(Of String, Object)
            ' ParameterName keeps its @ prefix, which is why the keys read above include it.
            Return parameters.ToDictionary(Function(p) p.ParameterName, Function(p) p.Value)
        End Function
    End Class
End Namespace
