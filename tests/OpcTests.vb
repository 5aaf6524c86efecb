Imports OPCAutomation

Public Class OpcTests

    ''' <summary>
    ''' The value that the stand-in OPC server holds for an item.
    ''' </summary>
    Private Shared Function Item(ByVal id As String) As Object
        ' The ID is added to a fresh group and read back. Index 0 of each array is filler because
        ' the arrays are used from 1. Values are kept by item ID for the whole process, so this
        ' read sees what the service wrote through its own group, or 0 if nothing was written.
        Dim group As OPCGroup = New OPCServerClass().OPCGroups.Add("test")
        Dim serverHandles As Array = Nothing, errors As Array = Nothing, values As Array = Nothing
        group.OPCItems.AddItems(1, {"", id}, {0, 1}, serverHandles, errors)
        group.SyncRead(OPCDataSource.OPCDevice, 1, serverHandles, values, errors)
        Return values(1)
    End Function

    <Fact>
    Public Sub AnOpcZoneGetsTheRemainingMinutesAndItsUserANotification()
        Running.Reset()
        Running.Zone("Z1", 1, 0, 0, 21, 2, "AV", 0, "Link1", "PV")
        Running.Query("INSERT INTO tbl_USER VALUES ('U1', 'Ann', 'Lee', 'ann@example.com')")
        Running.Request("R1", "Z1", 0, 10, 60, user:="U1")
        Using s As New Running()
            ' 60 is the request's minutes left: it ends 60 minutes from now.
            Assert.Equal(60, Item("Link1.@21.AV.PV#2"))
            Assert.Equal(1L, CLng(Running.Column("R1", "fExecuted")))
            Assert.Equal("Zone 1|is active until", Running.Query("SELECT fZone || '|' || fAction FROM tbl_Notifications WHERE fUser = 'Ann Lee'"))
        End Using
    End Sub

    <Fact>
    Public Sub ARequestForFewerMinutesThanTheItemHoldsSucceedsWithoutAWrite()
        Running.Reset()
        Running.Zone("Z1", 1, 0, 0, 22, 2, "AV", 0, "Link1", "PV")
        Running.Request("R1", "Z1", 0, 10, 60)
        Using s As New Running()
            ' R2 ends in 30 minutes, fewer than the 60 the item already holds, so it is marked
            ' executed while the item keeps 60.
            Running.Request("R2", "Z1", 0, 10, 30)
            s.Pass()
            Assert.Equal(1L, CLng(Running.Column("R2", "fExecuted")))
            Assert.Equal(60, Item("Link1.@22.AV.PV#2"))
        End Using
    End Sub

    <Fact>
    Public Sub ACurtailmentIsWrittenOnlyWhileTheRequestThatItNamesRuns()
        Running.Reset()
        Running.Zone("Z1", 1, 0, 0, 23, 2, "AV", 0, "Link1", "PV")
        Running.Zone("Z2", 2, 0, 0, 24, 2, "AV", 0, "Link1", "PV")
        ' C1 curtails R1, which still runs, to 10 minutes. C2 names R2, which ended 5 minutes ago,
        ' so it is neither executed nor written and its item reads 0. C3 names no request and is
        ' written.
        Running.Request("R1", "Z1", 0, 10, 2, executed:=1)
        Running.Request("C1", "Z1", 2, 1, 10, curtailed:="R1")
        Running.Request("R2", "Z2", 0, 70, -5, executed:=1)
        Running.Request("C2", "Z2", 2, 1, 10, curtailed:="R2")
        Running.Zone("Z3", 3, 0, 0, 26, 2, "AV", 0, "Link1", "PV")
        Running.Request("C3", "Z3", 2, 1, 10)
        Using s As New Running()
            Assert.Equal(10, Item("Link1.@23.AV.PV#2"))
            Assert.Equal(1L, CLng(Running.Column("C1", "fExecuted")))
            Dim newEnd As DateTime = Running.EndOf("R1")
            Assert.InRange(newEnd, Now.AddMinutes(9), Now.AddMinutes(10))
            Assert.Equal(newEnd.AddSeconds(-newEnd.Second), Running.Column("R1", "eventend"))
            Assert.Contains("] CURTAILED Zone #1 in 10 minutes (Zone 1).", Running.Log())
            Assert.Equal(0L, CLng(Running.Column("C2", "fExecuted")))
            Assert.Equal(0, Item("Link1.@24.AV.PV#2"))
            Assert.Equal(1L, CLng(Running.Column("C3", "fExecuted")))
            Assert.Equal(10, Item("Link1.@26.AV.PV#2"))
        End Using
    End Sub

    <Fact>
    Public Sub AZoneWithoutAnOpcTagFailsWithTheOpcError()
        Running.Reset()
        ' An empty tag makes the ID start with .@, which AddItems refuses with
        ' OPC_E_INVALIDITEMID.
        Running.Query("INSERT INTO tbl_Zone (fPK, fName, fZoneNumber, fBACnet, fDeviceAddress, fInstanceNumber, fObjectCode, fOPCTagName, fAttribute) " &
                      "VALUES ('Z1', 'Zone 1', 1, 0, 25, 2, 'AV', '', 'PV')")
        Running.Request("R1", "Z1", 0, 10, 60, tries:=4)
        Using s As New Running()
            Assert.Equal(5L, CLng(Running.Column("R1", "fExecuteTryCount")))
            Assert.Contains("OPC failure, error = OPC_E_INVALIDITEMID", Running.Log())
            Assert.Contains("FAIL - RETRY Zone #1 (Zone 1)", Running.Log())
        End Using
    End Sub
End Class
