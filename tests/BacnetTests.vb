Imports System.IO

Public Class BacnetTests

    ''' <summary>
    ''' Six zones of different device codes, each at its own listed address, get one request each
    ''' that started 10 minutes ago and ends in 60. In each expected line the first field is the
    ''' zone's address and 85 is BACnet's Present_Value property; the code-1 and code-6 zones, made
    ''' with instance 0, are written at instances 2 and 1.
    ''' </summary>
    <Fact>
    Public Sub EachDeviceFamilyGetsTheWritesThatItsCodeBuilds()
        Running.Reset("11", "12", "13", "14", "15", "16")
        Running.Zone("Z1", 1, 1, 1, 11, 0)
        Running.Zone("Z3", 3, 1, 3, 12, 7, "4", 8)
        Running.Zone("Z6", 6, 1, 6, 13, 0)
        Running.Zone("Z7", 7, 1, 7, 14, 3)
        Running.Zone("Z8", 8, 1, 8, 15, 20, "5", 9)
        Running.Zone("Z4", 4, 1, 4, 16, 5)
        ' With this row the code-8 zone at instance 20 is written twice, at 20 and at 21, as the
        ' expected lines show.
        Running.Query("INSERT INTO tbl_ZoneBACnetPoints VALUES (20, 21, 8)")
        For Each zone As String In {"Z1", "Z3", "Z6", "Z7", "Z8", "Z4"}
            Running.Request("R" & zone, zone, 0, 10, 60)
        Next
        Using s As New Running()
            ' Sorted, since the order in which the zones are written is not checked; the code-7
            ' and code-4 lines end in 60, the request's remaining minutes.
            Assert.Equal({"11 19 2 85 1 -1 2 2", "12 4 7 85 8 -1 9 1", "13 5 1 85 1 -1 9 1", "14 2 3 85 6 -1 4 60",
                          "15 5 20 85 9 -1 9 1", "15 5 21 85 9 -1 9 1", "16 2 5 85 1 -1 2 60"}, Running.Writes().OrderBy(Function(w) w))
            Assert.Equal(6L, CLng(Running.Query("SELECT COUNT(*) FROM tbl_Executed_Overrides WHERE fExecuted = 1 AND fSchedulerExecuteTime IS NOT NULL AND fSchedulerExecuteDate IS NOT NULL")))
        End Using
    End Sub

    ''' <summary>
    ''' The notification joins the user's email and first and last name to the zone's name and
    ''' number, with fSent 0.
    ''' </summary>
    <Fact>
    Public Sub AnActivatedRequestQueuesANotificationToItsUser()
        Running.Reset("12")
        Running.Zone("Z3", 3, 1, 3, 12, 7)
        Running.Query("INSERT INTO tbl_USER VALUES ('U1', 'Ann', 'Lee', 'ann@example.com')")
        Running.Request("R1", "Z3", 0, 10, 60, user:="U1")
        Using s As New Running()
            Assert.Equal("ann@example.com|Ann Lee|Zone 3|3|is active until|0", Running.Query("SELECT fEmail || '|' || fUser || '|' || fZone || '|' || fZoneNumber || '|' || fAction || '|' || fSent FROM tbl_Notifications"))
        End Using
    End Sub

    ''' <summary>
    ''' No device is listed, so both first sends fail: R1 goes from no tries to 1 and R2 from 4 to
    ''' 5.
    ''' </summary>
    <Fact>
    Public Sub AFailedRequestCountsItsTriesAndAFifthFailureIsRetriedEveryFourthPass()
        Running.Reset()
        Running.Zone("Z1", 1, 1, 3, 12, 7)
        Running.Zone("Z2", 2, 1, 3, 13, 7)
        Running.Request("R1", "Z1", 0, 10, 60)
        Running.Request("R2", "Z2", 0, 10, 24 * 60, tries:=4)
        Using s As New Running()
            Assert.Equal(1L, CLng(Running.Column("R1", "fExecuteTryCount")))
            Assert.Equal(5L, CLng(Running.Column("R2", "fExecuteTryCount")))
            Assert.Contains("FAIL - RETRY Zone #1", Running.Log())
            ' One more pass retries R1 (count 2); R2, past its fifth failure, is not sent again
            ' until the third pass after the start, by which time address 13 is listed.
            s.Pass()
            Assert.Equal(2L, CLng(Running.Column("R1", "fExecuteTryCount")))
            s.Pass()
            Running.Devices("13")
            s.Pass()
            Assert.Equal(1L, CLng(Running.Column("R2", "fExecuted")))
            Assert.Contains(" RETRY Zone #2 (Zone 2).", Running.Log())
            ' Address 12 was never listed, so R1's writes were never acknowledged and R2's is the
            ' only line.
            Assert.Equal({"13 4 7 85 8 -1 9 1"}, Running.Writes())
        End Using
    End Sub

    <Fact>
    Public Sub AMissingToolFailsTheRequestAndThePassGoesOn()
        Running.Reset("12")
        Running.Zone("Z1", 1, 1, 3, 12, 7)
        Running.Request("R1", "Z1", 0, 10, 60)
        ' With bacwp.exe renamed the tool cannot be started; the Finally puts it back even when an
        ' assertion throws, because the other tests run it.
        File.Move(Running.Tools & "bacwp.exe", Running.Tools & "bacwp.gone")
        Try
            Using s As New Running()
                Assert.Equal(1L, CLng(Running.Column("R1", "fExecuteTryCount")))
                Assert.Contains("FAIL - RETRY Zone #1", Running.Log())
            End Using
        Finally
            File.Move(Running.Tools & "bacwp.gone", Running.Tools & "bacwp.exe")
        End Try
    End Sub

    ''' <summary>
    ''' Each request ran from 70 minutes ago to 5 minutes ago and is marked executed, so each is due
    ''' for release, written with 0 0 in the last two fields; only address 15 is listed at first.
    ''' </summary>
    <Fact>
    Public Sub AnEndedRequestIsReleasedAndFailedReleasesAreCountedAndRetried()
        Running.Reset("15")
        Running.Zone("Z8", 8, 1, 8, 15, 20, "5", 9)
        Running.Query("INSERT INTO tbl_ZoneBACnetPoints VALUES (20, 21, 8)")
        Running.Zone("Z2", 2, 1, 4, 16, 5)
        Running.Zone("Z3", 3, 1, 3, 17, 7, "4", 8)
        Running.Request("R8", "Z8", 0, 70, -5, executed:=1)
        Running.Request("R2", "Z2", 0, 70, -5, executed:=1)
        ' R3 starts at 49 failed releases, so this pass's failure takes it to 50.
        Running.Request("R3", "Z3", 0, 70, -5, executed:=1, deactivateTries:=49)
        Using s As New Running()
            Assert.IsType(Of DateTime)(Running.Column("R8", "fDeactivatedTime"))
            Assert.Equal({"15 5 20 85 9 -1 0 0", "15 5 21 85 9 -1 0 0"}, Running.Writes())
            Assert.Equal(1L, CLng(Running.Column("R2", "fDeactivateTryCount")))
            Assert.Equal(50L, CLng(Running.Column("R3", "fDeactivateTryCount")))
            s.Pass()
            s.Pass()
            Running.Devices("17")
            s.Pass()
            Assert.Equal("17 4 7 85 8 -1 0 0", Running.Writes().Last())
            Assert.Contains(" DEACTIVATED Zone #3 (Zone 3).", Running.Log())
        End Using
    End Sub

    ''' <summary>
    ''' R1 has ended, but R2 on the same zone still runs, so R1 stays unreleased (fDeactivatedTime
    ''' reads back as DBNull) and, with R2 already executed, nothing is written.
    ''' </summary>
    <Fact>
    Public Sub AZoneThatAnotherRunningRequestCoversIsNotReleased()
        Running.Reset("12")
        Running.Zone("Z3", 3, 1, 3, 12, 7)
        Running.Request("R1", "Z3", 0, 70, -5, executed:=1)
        Running.Request("R2", "Z3", 0, 10, 60, executed:=1)
        Using s As New Running()
            Assert.IsType(Of DBNull)(Running.Column("R1", "fDeactivatedTime"))
            Assert.Empty(Running.Writes())
        End Using
    End Sub

    <Fact>
    Public Sub ACurtailmentReleasesTheZoneAndEndsTheRequestThatItNamesNow()
        Running.Reset("12")
        Running.Zone("Z3", 3, 1, 3, 12, 7)
        Running.Request("R1", "Z3", 0, 10, 60, executed:=1)
        ' C1, type 2, curtails R1; on this BACnet zone it releases the point at once and moves
        ' R1's end to now, logged as 0 hours, 0 minutes.
        Running.Request("C1", "Z3", 2, 1, 30, curtailed:="R1")
        Using s As New Running()
            Assert.Equal(1L, CLng(Running.Column("C1", "fExecuted")))
            Assert.Equal("12 4 7 85 8 -1 0 0", Running.Writes().First())
            Dim newEnd As DateTime = Running.EndOf("R1")
            Assert.InRange(newEnd, Now.AddMinutes(-1), Now)
            ' eventend keeps the new end only to the minute.
            Assert.Equal(newEnd.AddSeconds(-newEnd.Second), Running.Column("R1", "eventend"))
            Assert.Contains("] CURTAILED Zone #3 in 0 hours, 0 minutes (Zone 3).", Running.Log())
        End Using
    End Sub
End Class
