''' <summary>
''' Checks the retry rules directly: how often a queued request or release is resubmitted and when
''' it is dropped, that the retry lists keep one entry per key, that an expired request is
''' abandoned, and that a failing batch update is logged. It also checks how device codes map to
''' device families. The list tests call Running.Reset first because the lists are static fields
''' that outlive each test.
''' </summary>
Public Class RuleTests

    Private Shared Function Retry(ByVal pk As String, ByVal requestEnd As DateTime) As RetryRequest
        Return New RetryRequest(pk, "", 12, 7, 60, "4", "PV", 0, 3, "Zone 3", True, 3, requestEnd, 8)
    End Function

    <Fact>
    Public Sub TheRetrySchedulesSubmitEveryFourthTickUntilTheirLimitThenRemove()
        ' A request ticks WAIT three times in four; ticks 4, 8, 12, 16 and 20 submit, five tries
        ' in all, and ticks 24, 28 and 32 remove it and leave it Abandoned.
        Dim request As RetryRequest = Retry("A", Now.AddHours(1))
        Dim got = Enumerable.Range(1, 32).Select(Function(i) request.Tick("A")).ToArray()
        Dim expected = Enumerable.Range(1, 32).Select(Function(i) If(i Mod 4 <> 0, RetryRequest.WAIT, If(i <= 20, RetryRequest.SUBMIT, RetryRequest.REMOVE))).ToArray()
        Assert.Equal(expected, got)
        Assert.True(request.Abandoned)

        ' A release submits on each fourth tick through 200, fifty tries, then returns REMOVE on
        ' every tick from 204.
        Dim release As New RetryDeactivation("B", 12, 7, 3, 0, 3, "Zone 3", 8)
        got = Enumerable.Range(1, 208).Select(Function(i) release.Tick("B")).ToArray()
        expected = Enumerable.Range(1, 208).Select(Function(i) If(i >= 204, RetryDeactivation.REMOVE, If(i Mod 4 <> 0, RetryDeactivation.WAIT, RetryDeactivation.SUBMIT))).ToArray()
        Assert.Equal(expected, got)
    End Sub

    <Fact>
    Public Sub TheRetryListsHoldOneEntryPerKeyAndRemoveByKey()
        Running.Reset()
        RetryRequests.Add(Retry("A", Now.AddHours(1)))
        ' The second A is not added, so B sits at index 1, and removing A moves it to 0.
        RetryRequests.Add(Retry("A", Now.AddHours(1)))
        RetryRequests.Add(Retry("B", Now.AddHours(1)))
        Assert.Equal(1, RetryRequests.FindIndex("B"))
        RetryRequests.Remove("A")
        Assert.Equal({-1, 0}, {RetryRequests.FindIndex("A"), RetryRequests.FindIndex("B")})

        RetryDeactivations.Add(New RetryDeactivation("A", 12, 7, 3, 0, 3, "Zone 3", 8))
        RetryDeactivations.Add(New RetryDeactivation("A", 12, 7, 3, 0, 3, "Zone 3", 8))
        RetryDeactivations.Add(New RetryDeactivation("B", 12, 7, 3, 0, 3, "Zone 3", 8))
        Assert.Equal(1, RetryDeactivations.FindIndex("B"))
        RetryDeactivations.Remove("A")
        Assert.Equal({-1, 0}, {RetryDeactivations.FindIndex("A"), RetryDeactivations.FindIndex("B")})
    End Sub

    <Fact>
    Public Sub RetryAllAbandonsARequestPastItsEnd()
        Running.Reset()
        Dim request As RetryRequest = Retry("A", Now.AddMinutes(-1))
        RetryRequests.Add(request)
        ' The request ended a minute ago, so this first RetryAll drops it from the list as
        ' abandoned.
        RetryRequests.RetryAll(Nothing, "#12:00:00 AM#", "#" & Today.ToString("MM/dd/yyyy") & "#")
        Assert.True(request.Abandoned)
        Assert.Equal(-1, RetryRequests.FindIndex("A"))
    End Sub

    <Fact>
    Public Sub RetryAllLogsABatchUpdateThatFails()
        Running.Reset("12")
        Using s As New Running()
            RetryRequests.Add(Retry("A", Now.AddHours(1)))
            RetryDeactivations.Add(New RetryDeactivation("B", 12, 7, 3, 0, 3, "Zone 3", 8))
            ' This connection is never opened, so each Execute on it throws the closed-object
            ' message. Of four ticks only the fourth submits, once per list, so the message
            ' appears twice and the split gives three parts.
            Dim lost As New ADODB.Connection()
            For tick As Integer = 1 To 4
                RetryRequests.RetryAll(lost, "#12:00:00 AM#", "#" & Today.ToString("MM/dd/yyyy") & "#")
                RetryDeactivations.RetryAllDeactivations(lost, "#12:00:00 AM#", "#" & Today.ToString("MM/dd/yyyy") & "#")
            Next
            Assert.Equal(3, Running.Log().Split({"Operation is not allowed when the object is closed."}, StringSplitOptions.None).Length)
        End Using
    End Sub

    <Fact>
    Public Sub TheDeviceCodeTestsMatchTheirCodesAndNeverNull()
        ' The codes are 1 ASIC1, 2 and 3 ASIC3, 6 BACiQ, 7 JACE and 8 Delta; DBNull gives false
        ' for each test, but a non-numeric string throws.
        Assert.Equal({True, False}, {Utilities.isASIC1Device(1), Utilities.isASIC1Device(2)})
        Assert.Equal({True, True, False}, {Utilities.isASIC3Device(2), Utilities.isASIC3Device(3), Utilities.isASIC3Device(4)})
        Assert.Equal({True, False}, {Utilities.isBACiQDevice(6), Utilities.isBACiQDevice(7)})
        Assert.Equal({True, False}, {Utilities.isJACEDevice(7), Utilities.isJACEDevice(8)})
        Assert.Equal({True, False}, {Utilities.isDeltaEntelliweb(8), Utilities.isDeltaEntelliweb(6)})
        Dim tests As Func(Of Object, Boolean)() = {AddressOf Utilities.isASIC1Device, AddressOf Utilities.isASIC3Device, AddressOf Utilities.isBACiQDevice, AddressOf Utilities.isJACEDevice, AddressOf Utilities.isDeltaEntelliweb}
        Assert.All(tests, Sub(test) Assert.False(test(DBNull.Value)))
        Assert.Throws(Of InvalidCastException)(Function() Utilities.isJACEDevice("seven"))
    End Sub
End Class
